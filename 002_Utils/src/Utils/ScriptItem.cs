/*
 * Switch whose first argument names the group it targets, falling back to the switch name when
 * there are no arguments.
 */
namespace Utils
{
    public class ScriptItem : CmdLineItem
    {
        public static ScriptItem FromCmdLineItem(CmdLineItem c) {
            return c == null ? null : new ScriptItem { name = c.name, @params = c.@params };
        }

        public string GetGroupName() {
            return @params.IsNullOrEmpty() ? name : @params[0];
        }
    }
}
