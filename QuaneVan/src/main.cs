/*
 * Launches DaldemexCRON.exe from the running program's own folder, but only when no process with
 * that name is found, printing a status line either way.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace QuaneVan
{
    static class main
    {
    	static bool CheckIfRunning(string sProcessName)
        {
        	try {
        		Process.GetProcessesByName(sProcessName);
			    Process[] ps = Process.GetProcesses();
			    int i = 0;
				
				int processcount = 0;
			    for ( i = 0; i <= ps.Length - 1 ; i++ ) {
			        // Exact, case-sensitive match against ProcessName, which carries no ".exe"
			        // extension.
			        if (ps[i].ProcessName == sProcessName) {
			        	processcount += 1;
			        }
			    }
			    
				if (processcount > 0) {
					return true;
				}
				else {
					return false;
				}
        	}
        	catch (Exception ex){
        		// Any failure while listing processes counts as not running, so Main then starts a
        		// new instance.
        		Console.WriteLine("*** ERROR :" + ex.ToString ());
        		return false;
        	}
        	
        }
        
        [STAThread]
        public static void Main()
        {
        	if (main.CheckIfRunning ("DaldemexCRON") == true) {
        		Console.WriteLine ("*** Process ist bereits gestartet...");
        	} else {
        		Console.WriteLine ("*** Starte Process...");
				// The path is joined with a backslash, so it assumes Windows separators.
				Process.Start (Path.GetDirectoryName(Assembly.GetEntryAssembly().Location) + @"\DaldemexCRON.exe");
        	}
        }
    }
}
