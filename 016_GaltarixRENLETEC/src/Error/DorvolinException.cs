/*
 * Builds the product's base exception, which keeps a module prefix, an error number, an
 * unformatted message and its arguments. All three public constructors funnel into `Init`, which
 * replaces a null prefix or message with an empty string and builds `Source`. `Message` applies
 * the arguments each time it is read. Serialization writes the four fields under fixed names that
 * the protected constructor reads back.
 */
using System;
using System.Runtime.Serialization;

namespace Galtarix.RENLETEC.Error
{
   /// <summary>
   /// Base exception of the product: carries a module prefix, an error number and a message
   /// that may hold String.Format arguments ({0}, {1}...), formatted on demand.
   /// </summary>
   [Serializable, CLSCompliant(true)]
   public class DorvolinException : Exception, ISerializable
   {
      /// <summary>Error number (protected: derived classes pass on the number of a wrapped exception)</summary>
      protected int m_nError;

      private string m_strModule;
      private string m_strMessage;
      /// <summary>
      /// The arguments stay unapplied here; `Message` formats them on every read.
      /// </summary>
      private object[] m_oArguments;

      public DorvolinException(string strModulePrefix, object oSource, int nError, string strMessage, params object[] oArguments)
         : base(strMessage)
      {
         Init(strModulePrefix, oSource, nError, strMessage, oArguments);
      }

      public DorvolinException(string strModulePrefix, int nError, string strMessage, params object[] oArguments)
         : base(strMessage)
      {
         Init(strModulePrefix, null, nError, strMessage, oArguments);
      }

      /// <summary>Wraps any exception; a DorvolinException passes on its number and arguments.</summary>
      public DorvolinException(string strModulePrefix, Exception oException)
         : base(oException == null ? "" : oException.Message, oException)
      {
         DorvolinException oDorvolin = oException as DorvolinException;
         if (oDorvolin != null)
         {
            // Copies the raw message and arguments rather than the formatted text, so formatting
            // still happens once, in `Message`; `Source` ends up as the prefix alone.
            Init(strModulePrefix, null, oDorvolin.Error, oDorvolin.MessageUnformatted, oDorvolin.MessageArguments);
         }
         else
         {
            // For any other exception, its `HResult` becomes the error number and its `Source` is
            // combined with the prefix; a null exception gives error 0 and an empty message.
            Init(strModulePrefix, oException == null ? null : oException.Source,
               oException == null ? 0 : oException.HResult, oException == null ? "" : oException.Message, null);
         }
      }

      protected DorvolinException(SerializationInfo oInfo, StreamingContext oContext)
         : base(oInfo, oContext)
      {
         // These keys must match the names written in `GetObjectData`, or deserialization fails.
         m_nError = oInfo.GetInt32("m_nError");
         m_strModule = oInfo.GetString("m_strModule");
         m_strMessage = oInfo.GetString("m_strMessage");
         m_oArguments = (object[])oInfo.GetValue("m_oArguments", typeof(object[]));
      }

      public override void GetObjectData(SerializationInfo oInfo, StreamingContext oContext)
      {
         base.GetObjectData(oInfo, oContext);
         oInfo.AddValue("m_nError", m_nError);
         oInfo.AddValue("m_strModule", m_strModule);
         oInfo.AddValue("m_strMessage", m_strMessage);
         // Arguments travel as text so that any argument survives serialization
         object[] oArguments = null;
         if (m_oArguments != null)
         {
            oArguments = new object[m_oArguments.Length];
            for (int i = 0; i < m_oArguments.Length; i++)
            {
               object oArg = m_oArguments[i];
               // Primitives, strings, DateTimes and nulls pass through unchanged, and anything
               // else becomes its `ToString` text; a `Guid` argument, for example, arrives as
               // text.
               oArguments[i] = (oArg == null || oArg.GetType().IsPrimitive || oArg is string || oArg is DateTime) ? oArg : oArg.ToString();
            }
         }
         // Passing the type lets a null array round-trip as null.
         oInfo.AddValue("m_oArguments", oArguments, typeof(object[]));
      }

      private void Init(string strModulePrefix, object oSource, int nError, string strMessage, object[] oArguments)
      {
         // Replacing nulls with empty strings keeps the later `Length` checks and `string.Format`
         // away from null.
         m_strModule = strModulePrefix == null ? "" : strModulePrefix;
         m_nError = nError;
         m_strMessage = strMessage == null ? "" : strMessage;
         m_oArguments = oArguments;

         string strSource = oSource as string;
         if (strSource == null && oSource != null)
         {
            // A non-string source is replaced by its type's full name.
            strSource = oSource.GetType().FullName;
         }
         if (string.IsNullOrEmpty(strSource))
         {
            Source = m_strModule;
         }
         else
         {
            // For example, prefix "ACS" with source "Foo" gives "ACS:Foo", an empty prefix gives
            // "Foo", and no source gives "ACS".
            Source = m_strModule.Length > 0 ? m_strModule + ":" + strSource : strSource;
         }
      }

      /// <summary>Error number</summary>
      public int Error
      {
         get { return m_nError; }
      }

      /// <summary>The message with its arguments filled in</summary>
      public override string Message
      {
         get
         {
            // Without arguments the text is returned as it is, so braces in it are never parsed.
            if (m_oArguments == null || m_oArguments.Length == 0)
            {
               return m_strMessage;
            }
            try
            {
               return string.Format(m_strMessage, m_oArguments);
            }
            catch (FormatException)
            {
               // For example, "Bad {2}" with the single argument "x" makes `Format` throw, so the
               // result is "Bad {2} x".
               return m_strMessage + " " + string.Join(" ", Array.ConvertAll(m_oArguments, o => o == null ? "" : o.ToString()));
            }
         }
      }

      /// <summary>The message with the error number in front</summary>
      public string MessageWithNumber
      {
         // For example, error 42 with message "Disk full" reads "42: Disk full".
         get { return m_nError.ToString() + ": " + Message; }
      }

      /// <summary>The message before its arguments are filled in</summary>
      public string MessageUnformatted
      {
         get { return m_strMessage; }
      }

      /// <summary>The message arguments (may be null)</summary>
      public object[] MessageArguments
      {
         get { return m_oArguments; }
      }
   }
}
