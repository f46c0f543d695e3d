/*
 * Measures elapsed milliseconds between TimerStart and TimerStop, which must be called in that
 * order on the same instance. It uses the high-resolution counter when a nonzero frequency was
 * read at construction, and the tick count otherwise.
 */
using System;

//--------------------
namespace solrero.Timers
//--------------------
{
	//--------------------
	public class StdTimer
	//--------------------
	{	
		private long TmStart,TmEnd,Freq;
		private double dblFreq;		
		/// <summary>
		/// Static, so a value set through OverHead on any instance is subtracted by every instance,
		/// but only in the high-resolution path.
		/// </summary>
		static private double mOverHead;

		//--------------------
		public StdTimer()
		//--------------------
		{							
			Win32.QueryPerformanceFrequency(ref Freq);
			// Gives counts per millisecond. A frequency of 10,000,000 gives 10,000, so a counter
			// difference of 25,000 yields 2.5 ms before overhead.
			dblFreq = Freq/1000d;				
		}

		//--------------------
		public double OverHead
		//--------------------
		{
			get{return mOverHead;}
			set{mOverHead=value;}
		}
		
		//--------------------
		public Object TimerStart()
		//--------------------
		{
			if (Freq!=0)
				Win32.QueryPerformanceCounter(ref TmStart);
			else
				TmStart = Win32.GetTickCount();
			return null;
		}
		
		//--------------------
		public double TimerStop()
		//--------------------
		{
			if (Freq!=0)
			{
				Win32.QueryPerformanceCounter(ref TmEnd);
				return (TmEnd-TmStart)/dblFreq-mOverHead;
			}
			else
			{
				TmEnd = Win32.GetTickCount();
				// Tick values are already milliseconds, and a negative difference is returned as
				// zero.
				return Math.Max(TmEnd-TmStart,0);
			}
		}
		
		
	};

}
