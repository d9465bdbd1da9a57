/*
 * Remoting servant registered as a single-call well-known type, so each call gets a fresh instance
 * that reads ACServiceImp.ActiveServices. Both methods gather the error or warning resource
 * messages of every loaded service into one flat string array, in dependency start order.
 */
using System;
using System.Collections;

using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Configuration;
using Microsoft.Win32;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Tcp;

using Galtarix.RENLETEC.ACLicClnt;
#region Comments
///
/// Used by Management Console for the Validation process
/// 
#endregion
namespace Galtarix.ACService
{
    // This object is what remoting calls upon when doing a RemotingServices.Connect on Validation
    #region Servant
    public class ResourcesValidation : MarshalByRefObject, IValidate
	{
		#region Public
		public string[] ValidateErrors()
		{
            ArrayList oErrorMessages = new ArrayList();

            // Services returning null or an empty array add nothing; with no messages the result
            // is an empty array, not null.
            foreach (IAscentCaptureService oService in ACServiceImp.ActiveServices)
            {
                string[] strErrors = oService.ValidateErrorResources();
                if (strErrors != null && strErrors.Length > 0)
                {
                    oErrorMessages.AddRange(strErrors);
                }
            }

            // Copies the ArrayList into a typed array; the as-cast gives null for any entry that
            // is not a string.
            string[] strMessages = new string[oErrorMessages.Count];
            for (int i = 0; i < oErrorMessages.Count; i++)
            {
                strMessages[i] = oErrorMessages[i] as string;
            }

            return strMessages;
		}

        public string[] ValidateWarnings()
        {
            ArrayList oWarningMessages = new ArrayList();

            foreach (IAscentCaptureService oService in ACServiceImp.ActiveServices)
            {
                string[] strWarnings = oService.ValidateWarningResources();
                if (strWarnings != null && strWarnings.Length > 0)
                {
                    oWarningMessages.AddRange(strWarnings);
                }
            }

            string[] strMessages = new string[oWarningMessages.Count];
            for (int i = 0; i < oWarningMessages.Count; i++)
            {
                strMessages[i] = oWarningMessages[i] as string;
            }

            return strMessages;
        }
        #endregion
    }
    #endregion
}
