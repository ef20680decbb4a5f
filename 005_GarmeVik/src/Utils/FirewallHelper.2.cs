using NLog;

namespace GarmeVik.Utils
{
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
