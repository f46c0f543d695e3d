/*
 * Declares a single method that receives a service result together with the outgoing and incoming
 * SOAP text.
 */
using System;

namespace solrero.WebResult
{
	public interface ResultInterface
	{
		bool GetResult(Object szResult, string szSOAPOut, string szSOAPIn);
	}
}
