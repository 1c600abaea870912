using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace EvsaNiaAgent
{
	[StandardModule]
	internal sealed class Module1
	{
		[STAThread]
		public static void Main()
		{
			// Command returns an empty string when the program is started with no arguments.
			if (Operators.CompareString(Interaction.Command(), "", false) == 0)
			{
				string environmentVariable = Environment.GetEnvironmentVariable("ProgramFiles");
				string environmentVariable2 = Environment.GetEnvironmentVariable("WinDir");
				// Shell with Wait false starts each command without waiting, so these
				// registrations and the unblock run side by side with no guaranteed finish order.
				// The Framework and Framework64 copies of RegAsm write separate registry views for
				// 32-bit and 64-bit hosts.
				Interaction.Shell("\"" + environmentVariable2 + "\\Microsoft.NET\\Framework\\v4.0.30319\\RegAsm.exe\" /codebase \"" + environmentVariable + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus, false, -1);
				Interaction.Shell("\"" + environmentVariable2 + "\\Microsoft.NET\\Framework\\v4.0.30319\\RegAsm.exe\" \"" + environmentVariable + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus, false, -1);
				Interaction.Shell("\"" + environmentVariable2 + "\\Microsoft.NET\\Framework64\\v4.0.30319\\RegAsm.exe\" /codebase \"" + environmentVariable + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus, false, -1);
				Interaction.Shell("\"" + environmentVariable2 + "\\Microsoft.NET\\Framework64\\v4.0.30319\\RegAsm.exe\" \"" + environmentVariable + "\\EvsaNia\\EvsaNia.dll\"", AppWinStyle.MinimizedFocus, false, -1);
				Interaction.Shell("powershell -command \"unblock-file -path '" + environmentVariable + "\\EvsaNia\\EvsaNia.xlam'\"", AppWinStyle.MinimizedFocus, false, -1);
			}
			else if (Operators.CompareString(Strings.UCase(Strings.Left(Interaction.Command(), 4)), "SAY ", false) == 0)
			{
				// Mid starts after "SAY " and keeps at most 1000 characters. A bare "SAY" with no
				// trailing space fails the four-character test and falls through.
				Interaction.MsgBox("TEXT TO SAY: " + Strings.Mid(Interaction.Command(), 5, 1000), MsgBoxStyle.Information, "EvsaNiaAgent");
			}
			else if (Operators.CompareString(Strings.UCase(Interaction.Command()), "AAA", false) == 0)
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
