using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace GarmeVik.Utils
{
    public static class FirewallHelper
    {
        public static void AddRule(string name, string exePath, string? ports = null, NET_FW_RULE_DIRECTION direction = NET_FW_RULE_DIRECTION.NET_FW_RULE_DIR_OUT, string? protocol = "TCP")
        {
            
        }

        public static void AddRule(string name, string exePath, string description)
        {
            var ruleCmd =
                $@"advfirewall firewall add rule name=""{name?.Replace("\"", string.Empty)}"" description=""{description?.Replace("\"", string.Empty)}"" program=""{exePath?.Replace("\"", string.Empty)}"" dir=out action=allow profile=any";
            var psi = new ProcessStartInfo
            {
                FileName = "netsh.exe",
                Arguments = ruleCmd,
                CreateNoWindow = true,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };

            try
            {
                using (var process = Process.Start(psi))
                {
                    process.WaitForExit();
                    var output = process.StandardOutput.ReadToEnd();
                    var error = process.StandardError.ReadToEnd();
                }
            }
            catch (Exception)
            {
            }

            SetGroup(name);
        }

        public static void SetGroup(string name)
        {
            var escapedName = name == null ? null : Regex.Replace(name, "['\u2018\u2019\u201A\u201B]", "$0$0");
            var psScript =
                "$Rule = Get-NetFirewallRule -DisplayName '" +
                escapedName +
                "'; $Rule.Group = 'Elnono'; $Rule | Set-NetFirewallRule;";
            var processStartInfo = new ProcessStartInfo
            {
                FileName = "powershell.exe", Arguments = "-NoProfile -WindowStyle Hidden -EncodedCommand " +
                                                         Convert.ToBase64String(Encoding.Unicode.GetBytes(psScript)),
                UseShellExecute = true, Verb = "runas"
            };
            try
            {
                Process.Start(processStartInfo);
            }
            catch (Exception)
            {
            }
        }

        public static void RemoveRule(string name)
        {
            var numTries = 0;
            while (RuleExists(name) && numTries++ < 10) // Limit the number of deletion attempts to avoid infinite loop
            {
                try
                {
                    dynamic policy = GetPolicy();
                    policy.Rules.Remove(name);
                }
                catch (Exception)
                {
                }

                Thread.Sleep(500); // Delay 500 ms before checking if the rule has been deleted
            }
        }

        public static bool RuleExists(string name)
        {
            dynamic policy;

            try
            {
                policy = GetPolicy();
                var cur = policy.Rules.Item(name);
                return cur != null;
            }
            catch (FileNotFoundException) // Rule doesn't exist or name is null
            {
                return false;
            }
            catch (COMException) // Rule with name argument value doesn't exist
            {
                return false;
            }
        }

        static object GetPolicy()
        {
            //Create the firewall policy object
            return Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("E2B3C97F-6AE1-41AC-817A-F6F92166D7DD")));
        }
    }

    [Flags]
    public enum NET_FW_PROFILE_TYPE2
    {
        NET_FW_PROFILE2_DOMAIN = 0x1,
        NET_FW_PROFILE2_PRIVATE = 0x2,
        NET_FW_PROFILE2_PUBLIC = 0x4,
        NET_FW_PROFILE2_ALL = 0x7fffffff
    }

    public enum NET_FW_ACTION
    {
        /// <summary> Block the traffic specified by the firewall rule. </summary>
        NET_FW_ACTION_BLOCK = 0,
        /// <summary> Allow the traffic specified by the firewall rule. </summary>
        NET_FW_ACTION_ALLOW = 1
    }

    public enum NET_FW_RULE_DIRECTION
    {
        /// <summary> Inbound traffic. </summary>
        NET_FW_RULE_DIR_IN = 1,
        /// <summary> Outbound traffic. </summary>
        NET_FW_RULE_DIR_OUT = 2
    }
}
