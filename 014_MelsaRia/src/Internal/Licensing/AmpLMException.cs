/*
 * Application exception whose message comes from AmpLM.GetErrorText, with or without an error
 * code.
 */
using System;

namespace MelsaRia.Internal.Licensing
{
    internal class AmpLMException : ApplicationException
    {
        internal AmpLMException(int err) : base(AmpLM.GetErrorText(err))
        {
        }

        internal AmpLMException() : base(AmpLM.GetErrorText())
        {
        }
    }
}
