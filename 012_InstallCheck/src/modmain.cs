/*
 * Exits with code 1 when given exactly one argument and a process of that name is running;
 * otherwise Main returns with exit code 0, and any exception is swallowed.
 */
using System;
using System.Diagnostics;
using InstallCheck.My;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace InstallCheck {
    internal static class modmain {
        [STAThread]
        public static void Main() {
            try {
               // Short-circuiting skips the process lookup unless exactly one argument was passed.
               if (MyProject.Application.CommandLineArgs.Count == 1 && ProcessRunning(MyProject.Application.CommandLineArgs[0])) {
                    Environment.Exit(1);
                }
            } catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Exception exit = ex;
                ProjectData.ClearProjectError();
            }
        }
        
        private static bool ProcessRunning(string p) {
            try {
                Process[] oSysProcess = Process.GetProcessesByName(p);
                if (oSysProcess != null && oSysProcess.Length > 0) {
                    return true;
                }
            } catch (Exception ex) {
                // A failed lookup is recorded then cleared, so the method falls through to false.
                ProjectData.SetProjectError(ex);
                Exception exit = ex;
                ProjectData.ClearProjectError();
            }
            return false;
        }	
    }
}
