/*
 * Each log message goes to the provider held by DocStorage.Instance, tagged with a severity, and
 * to Trace. Notifications go to a window registered through SetNotificationWindow, and are dropped
 * until one is set, when configuration disables them, or when their priority is too low.
 */
using System.Diagnostics;
using System.Runtime.CompilerServices;
using DS;
using PWIntegratorNet;

namespace DS
{
public class Logger
{

 #region Logging

 public static void WriteTrace(string sMessage)
 {
  DocStorage.Instance.m_pProvider.WriteMessage(LOGGER_SEVERITY.LOG_INFO, sMessage);
  Trace.WriteLine(sMessage);
 }



 public static void WriteError(string sMessage)
 {
  DocStorage.Instance.m_pProvider.WriteMessage(LOGGER_SEVERITY.LOG_ERROR, sMessage);
  Trace.WriteLine("ERROR:" + sMessage);  
 }

 public static void WriteWarning(string sMessage)
 {
  DocStorage.Instance.m_pProvider.WriteMessage(LOGGER_SEVERITY.LOG_WARNING, sMessage);
  Trace.WriteLine("WARNING:" + sMessage);  
 }
 #endregion

 #region Notification



 /// <summary>
 /// Null until SetNotificationWindow is called, so notifications sent before then are lost.
 /// </summary>
 static INotificationWindow	s_inWindow = null;

 public static void WriteNotification(string sMessage, string sWindowCaption, NotificationPriority priority)
 {
  if (null == s_inWindow)
   return;

  // An unknown minimum priority turns off all notifications.
  if (Configuration.LowestAllowedNotifications == NotificationPriority.unknown)
   return;

  // A priority passes only if its integer value is at least the configured minimum.
  if ((int)priority < (int)Configuration.LowestAllowedNotifications)
   return;

  s_inWindow.WriteNotification(sMessage, sWindowCaption, priority );
 }

 public static void WriteNotification(string sMessage, NotificationPriority priority)
 {
  WriteNotification(sMessage, LocalizedStrings.GeneralDlgTitle, priority);
 }

 public static void WriteLockUnlockNotification(string sMessage, NotificationPriority priority)
 {
  // Lock and unlock messages have their own switch, checked before the general priority filter.
  if(!Configuration.NotifyLockUnlock)  return;

  WriteNotification(sMessage, LocalizedStrings.GeneralDlgTitle, priority);
 }

 public static void SetNotificationWindow(INotificationWindow inWindow)
 {
  s_inWindow = inWindow;
 } 

 #endregion

}

}
