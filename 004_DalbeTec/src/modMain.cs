namespace DalbeTec {
using System;
using System.Collections;
using System.Security;
using System.Security.Policy;
using System.Security.Permissions;
using System.Net;

// ***************************************************************
//  Description
//     Adds a strong name code group to the machine policy level
//     of the security policy hierarchy.
// ***************************************************************

internal sealed class modMain
{

/// <summary>
/// The walk stops at the first level labelled Machine, so only that level is changed.
/// </summary>
[STAThread]
public static void Main()
{
   IEnumerator enumerator;
   PolicyLevel policyLevel = null;
   enumerator = SecurityManager.PolicyHierarchy();

   // A level whose cast or label read throws is skipped, and the walk goes on to the next one.
   while(enumerator.MoveNext())
   {
      try{
         PolicyLevel level = (PolicyLevel) enumerator.Current;
         // The match is ordinal, so the label must be exactly "Machine", including its case.
         if(string.CompareOrdinal(level.Label, "Machine") == 0)
         {
            policyLevel = level;
            break;
         }
      }catch(Exception){
      }
   }

   // If no Machine level turns up, nothing is added and no policy is saved.
   if(policyLevel != null)
   {
      // ---------------------------------------------------------
      //> Public key blob of the signing key (placeholder).
      //
      byte[] blob = new byte[160];

      // Build a StrongNameMembershipCondition to go with code group.
      StrongNamePublicKeyBlob tp_publickey = new StrongNamePublicKeyBlob(blob);
      // A null name and a null version let any assembly signed with this public key match,
      // whatever its name or version.
      StrongNameMembershipCondition tp_smc =
                                    new StrongNameMembershipCondition
      (
       tp_publickey,           // strong name policy assembly's public key
       null,                   // any assembly name
       null                    // any version
      );


      // Build a PermissionSet, which will contain all of the
      // permissions the signed assemblies need.
      PermissionSet tp_ps = new NamedPermissionSet("ps_RalsaVia");

      // Add SecurityPermission to permission set.
      SecurityPermission tp_sp =
         new SecurityPermission(PermissionState.None);

      // These flags are set together as one bit mask, so all three are granted at once.
      tp_sp.Flags =
         SecurityPermissionFlag.Assertion |
         SecurityPermissionFlag.UnmanagedCode |
         SecurityPermissionFlag.Execution;

      // Add UIPermission to permission set.
      UIPermission tp_up =
         new UIPermission(PermissionState.None);

      // The clipboard is denied outright, while all windows are allowed.
      tp_up.Clipboard = UIPermissionClipboard.NoClipboard;
      tp_up.Window    = UIPermissionWindow.AllWindows;

      // Add network (DNS and WebPermission) access to permission set.
      DnsPermission tp_dns_perm =
         new DnsPermission(PermissionState.Unrestricted);

      WebPermission tp_web_perm =
         new WebPermission(PermissionState.Unrestricted);

      // Add EnvironmentPermission to permission set.
      EnvironmentPermission tp_ep =
         new EnvironmentPermission(PermissionState.None);
      // Read access covers only the USERNAME environment variable.
      tp_ep.SetPathList(EnvironmentPermissionAccess.Read, "USERNAME");

      // Add IsolatedStorageFilePermission to permission set.
      IsolatedStorageFilePermission tp_isp =
         new IsolatedStorageFilePermission(PermissionState.Unrestricted);

      // These settings replace the unrestricted start, limiting storage to per-user, per-assembly
      // use.
      tp_isp.UsageAllowed = IsolatedStorageContainment.AssemblyIsolationByUser;
      // The quota is 1024 * 1024 = 1,048,576 bytes.
      tp_isp.UserQuota = 1024 * 1024;

      // Fill the PermissionSet with the needed permissions.
      tp_ps.SetPermission(tp_sp);
      tp_ps.SetPermission(tp_up);
      tp_ps.SetPermission(tp_dns_perm);
      tp_ps.SetPermission(tp_web_perm);
      tp_ps.SetPermission(tp_ep);
      tp_ps.SetPermission(tp_isp);

      // Build a UnionCodeGroup to grant the matching assemblies the
      // permission set.
      PolicyStatement tp_ps2 =
         new PolicyStatement(tp_ps);

      // A union group grants its own set plus whatever its matching children grant.
      CodeGroup tp_cg =
         new UnionCodeGroup
      (
       tp_smc,                 // tp_cg will use this membership condition
       tp_ps2                  // tp_ps2 is the policy statement
      );

      tp_cg.Name        = "cg_RalsaVia";
      tp_cg.Description = "Code Group for RalsaVia Web Player and other related RalsaVia objects";
      tp_cg.MembershipCondition  = tp_smc;
      //
      // ---------------------------------------------------------

      policyLevel.RootCodeGroup.AddChild(tp_cg);

      // Save the Machine level, the one changed.
      try{
         // A failed save is reported, and the exit code 1 tells the caller the group was not installed.
         SecurityManager.SavePolicyLevel(policyLevel);
      }catch(Exception ex){
         Console.Error.WriteLine(ex.Message);
         Environment.ExitCode = 1;
      }
   }

}
}
}
