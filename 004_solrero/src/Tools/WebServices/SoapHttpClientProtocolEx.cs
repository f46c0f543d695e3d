/*
 * The base class of every client that clsWebServiceProxy generates: a SoapHttpClientProtocol that
 * keeps the exact SOAP text of its last request and response, copied as they cross the wire.
 */
using System.IO;
using System.Text;
using System.Web.Services.Protocols;
using System.Xml;

namespace solrero.Tools.WebServices
{
	public class SoapHttpClientProtocolEx : SoapHttpClientProtocol
	{
		private MemoryStream mSent;

		public string SoapRequest
		{
			get { return mSent == null ? null : Encoding.UTF8.GetString(mSent.ToArray()); }
		}

		public string SoapResponse { get; private set; }

		protected override XmlWriter GetWriterForMessage(SoapClientMessage message, int bufferSize)
		{
			mSent = new MemoryStream();
			SoapResponse = null;
			return new XmlTextWriter(new CopyStream(message.Stream, mSent), RequestEncoding ?? new UTF8Encoding(false));
		}

		protected override XmlReader GetReaderForMessage(SoapClientMessage message, int bufferSize)
		{
			SoapResponse = new StreamReader(message.Stream).ReadToEnd();
			return new XmlTextReader(new StringReader(SoapResponse));
		}

		// Writes through to the request stream and keeps a copy of every byte.
		private class CopyStream : Stream
		{
			private readonly Stream mTarget, mCopy;

			public CopyStream(Stream target, Stream copy)
			{
				mTarget = target;
				mCopy = copy;
			}

			public override void Write(byte[] buffer, int offset, int count)
			{
				mTarget.Write(buffer, offset, count);
				mCopy.Write(buffer, offset, count);
			}

			public override void Flush() { mTarget.Flush(); }
			public override void Close() { mTarget.Close(); base.Close(); }
			public override bool CanRead { get { return false; } }
			public override bool CanSeek { get { return false; } }
			public override bool CanWrite { get { return true; } }
			public override long Length { get { return mCopy.Length; } }
			public override long Position { get { return mCopy.Length; } set { throw new System.NotSupportedException(); } }
			public override int Read(byte[] buffer, int offset, int count) { throw new System.NotSupportedException(); }
			public override long Seek(long offset, SeekOrigin origin) { throw new System.NotSupportedException(); }
			public override void SetLength(long value) { throw new System.NotSupportedException(); }
		}
	}
}
