/*
 * Extension method that removes a fixed set of password, secret and client identity entries from
 * an IniFile.
 */
using Utils;

namespace TaskProcessor.Communicator
{
    public static class IniFileHelper
    {
        public static void RemoveSecurityInfo(this IniFile ini)
        {
            ini.RemoveKeys(null, "Password","KeyFilePassword", "ClientId", "ClientSecretValue", "TenantId", "SrcPwd", "DstPwd");
        }
    }



}
