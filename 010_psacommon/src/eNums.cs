/*
 * Defines log entry kinds and spam filter modes, each numbered from zero.
 */
namespace psacommon
{
	public enum LogType {
		Info,
		Warning,
		Error,
		Result
	}

	public enum SpamFilterModes  {
		Disabled,
		Server,
		User,
		Both
	} 
}
