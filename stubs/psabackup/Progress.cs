// Stand-in for the task and progress callbacks of Plesk 8's backup engine (psabackup), which can't
// be had here: the members that 018 implements and the stand-in DumpEnv calls.
using System;

namespace psabackup
{
	public interface ITask
	{
		void addLog(string name);
	}

	public interface ITaskProgress
	{
		void onError(Exception ex);
		ITask startTask(string name);
		void undoCost(UInt64 cost);
		void addCost(UInt64 cost);
		void delCost(UInt64 cost);
		void disableCancel();
		void addLog(string name);
		void runAsync();
		void enableCancel();
		void showError(string message, string details);
		bool showWarning(string message, string details);
	}
}
