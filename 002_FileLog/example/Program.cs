using System;
using FileLog;

// Logs one line through each logger into c:\temp\errlog.txt, then prints what ErrorLogger4 returns.
class Program
{
	static void Main()
	{
		ErrorLogger.Log("ErrorLogger\r\n");
		ErrorLogger1Bis.Log("ErrorLogger1Bis\r\n");
		ErrorLogger2.Log("ErrorLogger2\r\n");
		ErrorLogger3.Log("ErrorLogger3\r\n");
		// ErrorLogger1 keeps the file open for its lifetime, so it writes last.
		ErrorLogger1 logger = new ErrorLogger1();
		logger.Log("ErrorLogger1 first\r\n");
		logger.Log("ErrorLogger1 second\r\n");
		Console.WriteLine(ErrorLogger4.Log("ErrorLogger4 : "));
	}
}
