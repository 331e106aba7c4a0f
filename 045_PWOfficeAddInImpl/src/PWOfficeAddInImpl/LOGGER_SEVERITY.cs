/*
 * Logger severity levels, numbered downward from fatal at zero to trace at minus five.
 */
namespace PWOfficeAddInImpl
{
  public enum LOGGER_SEVERITY {
	LOG_FATAL = 0,
	LOG_ERROR = -1,
	LOG_WARNING = -2,
	LOG_INFO = -3,
	LOG_DEBUG = -4,
	LOG_TRACE = -5
}
}
