/*
 * Several logger variants append a string to one fixed log file, or in the last case skip the file
 * entirely. They differ in how they check code access permissions and in how long the file stays
 * open. ErrorLogger1 opens the file once in its constructor and reuses that stream. The others
 * open and close the file on every call.
 */
using System.IO;
using System.Runtime.CompilerServices;
using System.Security.Permissions;

namespace FileLog
{

  public class ErrorLogger
  {
    public static void Log(string s)
    {
      // Append mode creates the file if it is absent and writes at its end. No newline is added,
      // so successive messages run together.
      FileStream fs = new FileStream(@"c:\temp\errlog.txt", FileMode.Append);
      StreamWriter msgBuf = new StreamWriter(fs);
      msgBuf.Write(s);
      // Closing the writer flushes its buffered text into the file.
      msgBuf.Close();
      fs.Close();
    }
  }

  public class ErrorLogger1Bis
  {
    public static void Log(string s)
    {
      FileIOPermissionAccess myAccess = FileIOPermissionAccess.Append;
      FileIOPermission perm = new FileIOPermission(myAccess, Path.GetFullPath(@"c:\temp\errlog.txt"));
      // Demand walks the call stack and throws SecurityException unless every caller holds append
      // permission on this full path.
      perm.Demand();

      FileStream fs = new FileStream(@"c:\temp\errlog.txt", FileMode.Append);
      StreamWriter msgBuf = new StreamWriter(fs);
      msgBuf.Write(s);
      msgBuf.Close();
      fs.Close();
    }
  }

  public class ErrorLogger1
  {
    const string fname = @"c:\temp\errlog.txt";
    FileStream logStream;
    public ErrorLogger1()
    {
      FileIOPermissionAccess myAccess = FileIOPermissionAccess.Append;
      FileIOPermission perm = new FileIOPermission(myAccess, Path.GetFullPath(fname));
      perm.Demand();
      // The stream stays open for the instance's lifetime, and every Log call writes through it.
      logStream = new FileStream(fname, FileMode.Append);
    }

    public void Log(string s)
    {
      StreamWriter msgBuf = new StreamWriter(logStream);
      msgBuf.Write(s);
      // The text is flushed but the writer is not closed, because closing it would also close the
      // shared logStream.
      msgBuf.Flush();
    }
  }

  public class ErrorLogger2
  {
    public static void Log(string s)
    {
      FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.Append,Path.GetFullPath(@"c:\temp\errlog.txt"));
      // Assert ends the stack walk at this frame, so callers need not hold append permission
      // themselves.
      perm.Assert();

      FileStream fs = new FileStream(@"c:\temp\errlog.txt", FileMode.Append);
      StreamWriter msgBuf = new StreamWriter(fs);
      msgBuf.Write(s);
      msgBuf.Close();
      fs.Close();
    }
  }

    public class ErrorLogger3{
	    
	    //  Declaration
	    const string fname = @"c:\temp\errlog.txt";
		
		// One call at a time: requests logging together would otherwise share the file and fail.
		[MethodImpl(MethodImplOptions.Synchronized)]
		public static void Log(string s){
	    	FileStream fs = new FileStream(fname, FileMode.Append);
	    	StreamWriter msgBuf = new StreamWriter(fs);
	    	msgBuf.Write(s);
	    	msgBuf.Close();
	    	fs.Close();
		}
  
    }
    
    public class ErrorLogger4{
	
	/// <summary>
	/// Writes nothing and returns the input with the fixed suffix appended, so "x" gives
	/// "xErrorLogger4 sans fichier".
	/// </summary>
	public static string Log( string s)
	{ return s + "ErrorLogger4 sans fichier" ; }
	}
}
