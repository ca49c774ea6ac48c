using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

namespace DalbeTec.Tests
{
    public class PolicyTests
    {
        // Mono cannot save its built-in default policy (its PrintingPermission gives no XML), so the
        // Machine level that the installer saves reads a file (as does the Enterprise level): the
        // machine's own copy where there is one, else this least policy.
        const string LeastPolicy = "<configuration><mscorlib><security><policy><PolicyLevel version=\"1\">"
            + "<CodeGroup class=\"UnionCodeGroup\" version=\"1\" PermissionSetName=\"Nothing\"><IMembershipCondition class=\"AllMembershipCondition\" version=\"1\"/></CodeGroup>"
            + "</PolicyLevel></policy></security></mscorlib></configuration>";

        [Fact]
        public void AddsRalsaViaCodeGroupToSavedMachinePolicy()
        {
            var dir = NewConfigDir();
            var policyDir = Path.Combine(dir, "mono", "4.5");
            foreach (var name in new[] { "enterprisesec.config", "security.config" })
            {
                var own = Path.Combine("/etc/mono/4.5", name);
                File.WriteAllText(Path.Combine(policyDir, name), File.Exists(own) ? File.ReadAllText(own) : LeastPolicy);
            }
            Assert.Equal(0, Run(dir));
            var saved = File.ReadAllText(Path.Combine(policyDir, "security.config"));
            Assert.Contains("Name=\"cg_RalsaVia\"", saved);
            Assert.Contains("Name=\"ps_RalsaVia\"", saved);
            Assert.Contains("StrongNameMembershipCondition", saved);
        }

        [Fact]
        public void FailedSaveEndsWithErrorCode()
        {
            // No policy files: the Machine level is Mono's built-in default, which it cannot save.
            Assert.Equal(1, Run(NewConfigDir()));
        }

        // A new Mono configuration folder (MONO_CFG_DIR) with Mono's config and an empty mono/4.5.
        static string NewConfigDir()
        {
            var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(dir, "mono", "4.5"));
            File.Copy("/etc/mono/config", Path.Combine(dir, "mono", "config"));
            return dir;
        }

        // Runs the installer with its policy files under dir and returns its exit code.
        static int Run(string dir)
        {
            var psi = new ProcessStartInfo("mono", "\"" + Assembly.Load("DalbeTec").Location + "\"") { UseShellExecute = false, RedirectStandardError = true };
            psi.EnvironmentVariables["MONO_CFG_DIR"] = dir;
            psi.EnvironmentVariables["XDG_CONFIG_HOME"] = dir; // the User level's file
            using (var p = Process.Start(psi))
            {
                p.StandardError.ReadToEnd();
                Assert.True(p.WaitForExit(60000));
                return p.ExitCode;
            }
        }
    }
}
