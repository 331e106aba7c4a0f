/*
 * Exposes the project-sync message session key; the static constructor registers that session with
 * Ump.Provider before the key is first read.
 */
using ProjectWise.Integrations.Common;
using PwdiProjectPresentation.Messages;

namespace PwdiProjectPresentation
{
  public static class CmdSessionIds
  {
    static CmdSessionIds()
    {
      Ump.Provider.InitMsgSession(ProjSyncMsgSessionId);
    }
    public static  string ProjSyncMsgSessionId { get { return "SessionIdProjectSync"; } }
  }
}
