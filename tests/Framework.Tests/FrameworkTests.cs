/*
 * Tests of framework pieces: DataElement's XML lookups, typed attributes, copying and deletion;
 * ACIProperties and ACIServerException surviving a BinaryFormatter round trip; resource-backed
 * exception messages; and BackgroundWorker's timing and stop behaviour. RoundTrip serializes and
 * deserializes in memory with the binary formatter that remoting's binary channel also uses.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading;
using Galtarix.ACIS.ACISInterface;
using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Threading;
using Galtarix.RENLETEC.Xml;
using Xunit;

namespace Framework.Tests
{
    // A resource class as the parts write them: its strings are TestRes.resx, embedded as Framework.Tests.TestRes.resources.
    internal class TestRes : DorvolinResourceManager
    {
        public TestRes() : base(typeof(TestRes).FullName) { }
    }

    public class FrameworkTests
    {
        /// <summary>
        /// Serializes, then resets Position to 0 so deserialization reads from the start of the
        /// stream.
        /// </summary>
        private static T RoundTrip<T>(T oValue)
        {
            BinaryFormatter oFormatter = new BinaryFormatter();
            using (MemoryStream oStream = new MemoryStream())
            {
                oFormatter.Serialize(oStream, oValue);
                oStream.Position = 0;
                return (T)oFormatter.Deserialize(oStream);
            }
        }

        /// <summary>
        /// Walks an enumerator of DataElement values and collects one attribute from each, in
        /// enumeration order.
        /// </summary>
        private static List<string> Names(IEnumerator oEnum, string strAttribute)
        {
            List<string> oNames = new List<string>();
            while (oEnum.MoveNext()) oNames.Add(((DataElement)oEnum.Current).GetStringAttribute(strAttribute));
            return oNames;
        }

        [Fact]
        public void DataElement_LookupsCallersRelyOn()
        {
            DataElement oRoot = new DataElement();
            // A new element holds no XML yet and reports IsNull.
            Assert.True(oRoot.IsNull());
            oRoot.SetXmlString("<BatchCat><BatchClasses><BatchClass Name=\"A\" ID=\"1\"><File Path=\"a\" /></BatchClass>" +
                "<Other><BatchClass Name=\"nested\" /></Other><BatchClass Name=\"B\" ID=\"2\" /></BatchClasses>" +
                "<BatchDef><Fields><Name>field</Name></Fields><Name>Invoices</Name></BatchDef></BatchCat>");

            Assert.Null(oRoot.FindChildElementByName("ACIServer"));
            DataElement oClasses = oRoot.FindChildElementByName("BatchClasses");
            // Only direct children match, so the BatchClass nested inside Other is not returned.
            Assert.Equal(new[] { "A", "B" }, Names(oClasses.FindChildElementsByName("BatchClass"), "Name"));
            // A slash-separated path works both as a query and in FindChildElementByName, which
            // returns the first match.
            Assert.Equal(new[] { "a" }, Names(oRoot.FindChildElementsByQuery("BatchClasses/BatchClass/File"), "Path"));
            Assert.Equal("a", oRoot.FindChildElementByName("BatchClasses/BatchClass/File").GetStringAttribute("Path"));
            // deep: the nearest level first (the batch class name, not a field name further down)
            Assert.Equal("Invoices", oRoot.FindChildElementByName("BatchDef", true).FindChildElementByName("Name", true).ElementText);
            // Without the deep flag only direct children are searched, and the root has no Name
            // child.
            Assert.Null(oRoot.FindChildElementByName("Name"));

            // a copy is independent, and elements can be deleted while they are walked
            DataElement oCopy = oRoot.CopyElement();
            IEnumerator oEnum = oClasses.FindChildElementsByName("BatchClass");
            while (oEnum.MoveNext()) ((DataElement)oEnum.Current).Delete();
            Assert.False(oClasses.FindChildElementsByName("BatchClass").MoveNext());
            // The copy still has both classes, while the original's XML no longer contains class
            // A.
            Assert.Equal(2, Names(oCopy.FindChildElementByName("BatchClasses").FindChildElementsByName("BatchClass"), "Name").Count);
            Assert.DoesNotContain("ID=\"1\"", oRoot.GetXmlString());
        }

        [Fact]
        public void DataElement_TypedAttributesWithDefaults()
        {
            DateTime dtmUtc = new DateTime(2024, 5, 6, 7, 8, 9, DateTimeKind.Utc);
            DataElement oElement = new DataElement();
            oElement.SetXmlString("<File Attr=\"33\" Bad=\"x1\" ReadOnly=\"1\" Enable=\"False\" Retain=\"true\" LastUpdate=\"" +
                dtmUtc.ToString(DataElement.GetDateFormat()) + "\" />");

            Assert.Equal(33, oElement.GetIntAttribute("Attr"));
            // A missing int attribute defaults to 0, and a non-numeric value such as x1 falls back
            // to the supplied default of 7.
            Assert.Equal(0, oElement.GetIntAttribute("Missing"));
            Assert.Equal(7, oElement.GetIntAttribute("Bad", 7));
            Assert.Equal("LCI.Mailroom", oElement.GetStringAttribute("Folder", "LCI.Mailroom"));
            // A missing string attribute defaults to the empty string when no default is given.
            Assert.Equal("", oElement.GetStringAttribute("Folder"));
            // Both the 1/0 style and the true/false style are read, in any letter case. A missing
            // attribute uses the supplied default.
            Assert.True(oElement.GetBooleanAttribute("ReadOnly"));
            Assert.False(oElement.GetBooleanAttribute("Enable", true));
            Assert.True(oElement.GetBooleanAttribute("Missing", true));

            // The value was written with DataElement's own date format; it must read back equal
            // and marked as UTC.
            DateTime dtmRead = oElement.GetDateAttribute("LastUpdate");
            Assert.Equal(dtmUtc, dtmRead);
            Assert.Equal(DateTimeKind.Utc, dtmRead.Kind);

            // a boolean is written in the style the attribute already has
            oElement.SetBooleanAttribute("Retain", false);
            oElement.SetBooleanAttribute("ReadOnly", false);
            oElement.SetIntAttribute("Attr", 1);
            Assert.Contains("Retain=\"false\"", oElement.GetXmlString());
            Assert.Contains("ReadOnly=\"0\"", oElement.GetXmlString());
            // SetIntAttribute replaces the existing 33 with 1.
            Assert.Equal(1, oElement.GetIntAttribute("Attr"));
        }

        [Fact]
        public void ACIProperties_SerializationKeepsOrderAndCaseInsensitiveKeys()
        {
            ACIProperties oInner = new ACIProperties();
            oInner.AddInt32("TID", 5);
            ACIProperties oBag = new ACIProperties();
            // Keys come back upper-cased and in insertion order, and lookups ignore case. A nested
            // bag keeps its own keys after the round trip.
            oBag.AddString("zeta", "last-added-first");
            oBag.AddInt32("Alpha", 1);
            oBag.AddAciProperties("Inner", oInner);

            ACIProperties oCopy = RoundTrip(oBag);
            Assert.Equal(3, oCopy.Count);
            Assert.Equal("ZETA", oCopy.GetKey(0));
            Assert.Equal("ALPHA", oCopy.GetKey(1));
            Assert.Equal("last-added-first", oCopy["Zeta"]);
            Assert.Equal(1, oCopy.Get("alpha"));
            Assert.Equal(5, ((ACIProperties)oCopy["inner"])["tid"]);
        }

        [Fact]
        public void Exceptions_NumberMessageAndServerStackSurviveRemoting()
        {
            TestRes oRes = new TestRes();
            ACIServerException oServer;
            try
            {
                // 8013 selects the resource string, and 138 and /cache fill its placeholders, as
                // the expected message shows.
                throw new DorvolinException("ACISV", this, 8013, oRes.GetString(8013), 138, "/cache");
            }
            catch (DorvolinException oException)
            {
                Assert.Equal("Ascent Capture cache folder /cache is longer than 138 characters.", oException.Message);
                // The wrapper keeps the original's error number and message.
                oServer = new ACIServerException(oException, oException.Message);
            }

            ACIServerException oClient = RoundTrip(oServer);
            Assert.Equal(8013, oClient.Error);
            Assert.Equal("8013: Ascent Capture cache folder /cache is longer than 138 characters.", oClient.MessageWithNumber);
            // After deserialization the stack trace still names this test method, so the
            // server-side stack is carried across.
            Assert.Contains(nameof(Exceptions_NumberMessageAndServerStackSurviveRemoting), oClient.StackTrace);
        }

        /// <summary>
        /// Worker with a 3 s interval: run 1 returns true, meaning more work; run 2 throws; run 3
        /// signals the test.
        /// </summary>
        private class Worker : BackgroundWorker
        {
            public readonly List<DateTime> m_oRuns = new List<DateTime>();
            public int m_nHandled;
            public string m_strStopThread;
            public readonly ManualResetEvent m_oThirdRun = new ManualResetEvent(false);

            public Worker() : base(TimeSpan.FromSeconds(3)) { }

            protected override bool DoWork()
            {
                m_oRuns.Add(DateTime.Now);
                if (m_oRuns.Count == 2) throw new InvalidOperationException("second run fails");
                if (m_oRuns.Count == 3) m_oThirdRun.Set();
                return m_oRuns.Count == 1; // more work: run again at once
            }

            /// <summary>
            /// Counts exceptions from DoWork; the test expects exactly one, from the second run.
            /// </summary>
            protected override void HandleException(Exception oException) { m_nHandled++; }
            protected override string GetBackgroundThreadName() { return "Test Worker"; }
            /// <summary>
            /// Records the name of the thread that runs DoStop; the test expects the worker's named
            /// thread.
            /// </summary>
            protected override void DoStop() { m_strStopThread = Thread.CurrentThread.Name; }
        }

        [Fact]
        public void BackgroundWorker_RunsAgainAtOnce_SurvivesExceptions_StopsPromptly()
        {
            Worker oWorker = new Worker();
            oWorker.OnStart();
            Assert.True(oWorker.m_oThirdRun.WaitOne(20000));
            // true: the second run came at once; the exception went to HandleException and the thread waited the interval
            Assert.True((oWorker.m_oRuns[1] - oWorker.m_oRuns[0]).TotalSeconds < 2);
            Assert.True((oWorker.m_oRuns[2] - oWorker.m_oRuns[1]).TotalSeconds > 2.5);
            Assert.Equal(1, oWorker.m_nHandled);

            DateTime dtmStop = DateTime.Now;
            oWorker.OnStop();
            // OnStop must return within 2 s even though the next run is up to 3 s away, and no
            // fourth run may occur.
            Assert.True((DateTime.Now - dtmStop).TotalSeconds < 2);
            Assert.Equal(3, oWorker.m_oRuns.Count);
            Assert.Equal("Test Worker", oWorker.m_strStopThread);
        }
    }
}
