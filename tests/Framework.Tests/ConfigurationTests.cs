/*
 * Tests of configuration helpers: AscentInfo's registry-backed paths and station id, ACConfig's
 * reading, writing and change detection on the config file under ServerPath, and ACConfigUtil's
 * reversible string transform. xUnit creates a new instance for each test, so the constructor
 * saves the config file's text and Dispose restores or deletes the file after every test.
 */
using System;
using System.IO;
using Galtarix.ACConfiguration;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Error;
using Xunit;

namespace Framework.Tests
{
    // AscentInfo reads the registry that scripts/run seeds; ACConfig reads and writes <ServerPath>\Config\ACConfig.xml.
    public class ConfigurationTests : IDisposable
    {
        /// <summary>
        /// The root directory is taken from the environment, and the registry is expected to place
        /// the server and local paths directly beneath it.
        /// </summary>
        private readonly string m_strRun = Environment.GetEnvironmentVariable("BACKEND_RUN");
        private readonly string m_strFile = Path.Combine(AscentInfo.ServerPath, "Config", "ACConfig.xml");
        private readonly string m_strOld;

        public ConfigurationTests()
        {
            m_strOld = File.Exists(m_strFile) ? File.ReadAllText(m_strFile) : null;
        }

        public void Dispose()
        {
            if (m_strOld == null) File.Delete(m_strFile); else File.WriteAllText(m_strFile, m_strOld);
        }

        [Fact]
        public void AscentInfo_ReadsTheSeededRegistry()
        {
            Assert.Equal(Path.Combine(m_strRun, "server"), AscentInfo.ServerPath);
            Assert.Equal(Path.Combine(m_strRun, "local"), AscentInfo.LocalPath);
            Assert.Equal("STATION1", AscentInfo.StationIDRaw);
            // InstanceID is static and shared, so finally resets it to 0 for other tests.
            AscentInfo.InstanceID = 3;
            try
            {
                // the instance label comes from the library's own resources
                Assert.Equal("STATION1:Instance 3", AscentInfo.StationID);
            }
            finally
            {
                AscentInfo.InstanceID = 0;
            }
        }

        [Fact]
        public void ACConfig_ReadsUnderServerPath_AndSeesChanges()
        {
            File.WriteAllText(m_strFile, "<ACConfig><ACIServer RemoteSite=\"1\" /></ACConfig>");
            ACConfig oConfig = new ACConfig();
            // Even with empty paths, the file under ServerPath is found.
            oConfig.Initialize("", "");
            Assert.Equal("<ACConfig><ACIServer RemoteSite=\"1\" /></ACConfig>", oConfig.Read());
            Assert.False(oConfig.IsChanged());

            File.WriteAllText(m_strFile, "<ACConfig><ACIServer RemoteSite=\"0\" /></ACConfig>");
            // The modification time is moved 5 s ahead so IsChanged sees a change even when both
            // writes land on the same timestamp.
            File.SetLastWriteTime(m_strFile, DateTime.Now.AddSeconds(5));
            Assert.True(oConfig.IsChanged());
            Assert.Equal("<ACConfig><ACIServer RemoteSite=\"0\" /></ACConfig>", oConfig.Read());
        }

        [Fact]
        public void ACConfig_Write_AndRefusedBadWriteLeavesTheFile()
        {
            File.WriteAllText(m_strFile, "<ACConfig />");
            ACConfig oConfig = new ACConfig();
            oConfig.Initialize(AscentInfo.ServerPath, AscentInfo.LocalPath);
            oConfig.Write("<ACConfig><KFSNotification Enabled=\"1\" /></ACConfig>");
            Assert.Contains("<KFSNotification Enabled=\"1\" />", File.ReadAllText(m_strFile));
            Assert.Contains("<KFSNotification Enabled=\"1\" />", oConfig.Read());

            string strBefore = File.ReadAllText(m_strFile);
            // Malformed XML throws DorvolinException, and the file keeps exactly its earlier text.
            Assert.Throws<DorvolinException>(() => oConfig.Write("<ACConfig><bad"));
            Assert.Equal(strBefore, File.ReadAllText(m_strFile));
        }

        [Fact]
        public void ACConfigUtil_EncryptDecrypt_AndWrongInitString()
        {
            ACConfigUtil oUtil = new ACConfigUtil();
            // Mode 1 transforms the text with the init string and mode 0 reverses it. The
            // transformed text must be non-empty and must not show the plain text.
            string strEncrypted = oUtil.ACUtil(1, "INIT_PLACEHOLDER", "secret-Pw");
            Assert.NotEqual("", strEncrypted);
            Assert.DoesNotContain("secret", strEncrypted);
            Assert.Equal("secret-Pw", oUtil.ACUtil(0, "INIT_PLACEHOLDER", strEncrypted));
            // With a different init string, both directions return an empty string instead of
            // throwing.
            Assert.Equal("", oUtil.ACUtil(0, "another init string", strEncrypted));
            Assert.Equal("", oUtil.ACUtil(1, "another init string", "secret-Pw"));
        }
    }
}
