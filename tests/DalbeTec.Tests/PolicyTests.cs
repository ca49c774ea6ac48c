using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

namespace DalbeTec.Tests
{
    public class PolicyTests
    {
        // Mono cannot save its built-in default policy (its PrintingPermission gives no XML), and
        // SavePolicy stops at the first level that fails, so the Enterprise and Machine levels read a
        // file: the machine's own copy where there is one, else this least policy.
        const string LeastPolicy = "<configuration><mscorlib><security><policy><PolicyLevel version=\"1\">"
            + "<CodeGroup class=\"UnionCodeGroup\" version=\"1\" PermissionSetName=\"Nothing\"><IMembershipCondition class=\"AllMembershipCondition\" version=\"1\"/></CodeGroup>"
            + "</PolicyLevel></policy></security></mscorlib></configuration>";

        [Fact]
        public void AddsRalsaViaCodeGroupToSavedMachinePolicy()
        {
            var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            var policyDir = Path.Combine(dir, "mono", "4.5");
            Directory.CreateDirectory(policyDir);
            File.Copy("/etc/mono/config", Path.Combine(dir, "mono", "config"));
            foreach (var name in new[] { "enterprisesec.config", "security.config" })
            {
                var own = Path.Combine("/etc/mono/4.5", name);
                File.WriteAllText(Path.Combine(policyDir, name), File.Exists(own) ? File.ReadAllText(own) : LeastPolicy);
            }
            var psi = new ProcessStartInfo("mono", "\"" + Assembly.Load("DalbeTec").Location + "\"") { UseShellExecute = false };
            psi.EnvironmentVariables["MONO_CFG_DIR"] = dir;
            psi.EnvironmentVariables["XDG_CONFIG_HOME"] = dir; // the User level's file
            using (var p = Process.Start(psi))
                Assert.True(p.WaitForExit(60000));
            var saved = File.ReadAllText(Path.Combine(policyDir, "security.config"));
            Assert.Contains("Name=\"cg_RalsaVia\"", saved);
            Assert.Contains("Name=\"ps_RalsaVia\"", saved);
            Assert.Contains("StrongNameMembershipCondition", saved);
        }

        [Fact]
        public void FailedSaveEndsWithErrorCode()
        {
            // No policy files: the Machine level is Mono's built-in default, which it cannot save.
            var dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(dir, "mono", "4.5"));
            File.Copy("/etc/mono/config", Path.Combine(dir, "mono", "config"));
            var psi = new ProcessStartInfo("mono", "\"" + Assembly.Load("DalbeTec").Location + "\"") { UseShellExecute = false, RedirectStandardError = true };
            psi.EnvironmentVariables["MONO_CFG_DIR"] = dir;
            psi.EnvironmentVariables["XDG_CONFIG_HOME"] = dir;
            using (var p = Process.Start(psi))
            {
                p.StandardError.ReadToEnd();
                Assert.True(p.WaitForExit(60000));
                Assert.Equal(1, p.ExitCode);
            }
        }
    }
}
