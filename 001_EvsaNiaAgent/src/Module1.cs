using System;
using Microsoft.VisualBasic;

namespace EvsaNiaAgent
{
	internal static class Module1
	{
		[STAThread]
		public static void Main()
		{
			// Command returns an empty string when the program is started with no arguments.
			if (Interaction.Command() == "")
			{
				string programFiles = Environment.GetEnvironmentVariable("ProgramFiles");
				string winDir = Environment.GetEnvironmentVariable("WinDir");
				// Shell does not wait by default, so these registrations and the unblock run side
				// by side with no guaranteed finish order.
				// The Framework and Framework64 copies of RegAsm write separate registry views for
				// 32-bit and 64-bit hosts.
				Interaction.Shell("\"" + winDir + "\\Microsoft.NET\\Framework\\v4.0.30319\\RegAsm.exe\" /codebase \"" + programFiles + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus);
				Interaction.Shell("\"" + winDir + "\\Microsoft.NET\\Framework\\v4.0.30319\\RegAsm.exe\" \"" + programFiles + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus);
				Interaction.Shell("\"" + winDir + "\\Microsoft.NET\\Framework64\\v4.0.30319\\RegAsm.exe\" /codebase \"" + programFiles + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus);
				Interaction.Shell("\"" + winDir + "\\Microsoft.NET\\Framework64\\v4.0.30319\\RegAsm.exe\" \"" + programFiles + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus);
				Interaction.Shell("powershell -command \"unblock-file -path '" + programFiles + "\\EvsaNia\\EvsaNia.xlam'\"", AppWinStyle.MinimizedFocus);
			}
			else if (Strings.UCase(Strings.Left(Interaction.Command(), 4)) == "SAY ")
			{
				// Mid starts after "SAY " and keeps at most 1000 characters. A bare "SAY" with no
				// trailing space fails the four-character test and falls through.
				Interaction.MsgBox("TEXT TO SAY: " + Strings.Mid(Interaction.Command(), 5, 1000), MsgBoxStyle.Information, "EvsaNiaAgent");
			}
			else if (Strings.UCase(Interaction.Command()) == "AAA")
			{
				// The match is case-insensitive and must be the whole argument.
				Interaction.MsgBox("bbb", MsgBoxStyle.Information, "EvsaNiaAgent");
			}
			else
			{
				Interaction.MsgBox("Unrecognized command", MsgBoxStyle.Exclamation, "EvsaNiaAgent");
			}
		}
	}
}
