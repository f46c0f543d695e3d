/*
 * Declares the kernel32 entry points the stopwatch reads: the millisecond tick count since system
 * start, and the high-resolution counter with its frequency in counts per second.
 */
using System.Runtime.InteropServices;

namespace solrero.Timers
{
	/// <summary>
	/// The functions are internal, so only code in this assembly calls them.
	/// </summary>
	public class Win32  
	{
		// from kernel32.dll, this defines the startup time of the system ticks
		[DllImport("kernel32", CharSet=CharSet.Ansi,ExactSpelling=true,SetLastError=true)] 
		internal static extern int GetTickCount();

		// from kernel32.dll, this is the frequency of the hi-perf timer
		[DllImport("kernel32",CharSet=CharSet.Ansi,ExactSpelling=true,SetLastError=true)] 
		internal static extern bool QueryPerformanceFrequency(ref long lpFrequency);

		// from kernel32.dll, this is the counter of the hi-perf timer
		[DllImport("kernel32",CharSet=CharSet.Ansi,ExactSpelling=true,SetLastError=true)] 
		internal static extern bool QueryPerformanceCounter(ref long lpTime);
	}
}
