using System;
using System.IO;
using System.Threading.Tasks;
using Xunit;

namespace FileLog.Tests
{
	// Each test works in a folder of its own, where c:\temp\errlog.txt is a file of that literal name.
	public class ErrorLoggerTests
	{
		const string LogFile = @"c:\temp\errlog.txt";

		public ErrorLoggerTests()
		{
			string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
			Directory.CreateDirectory(folder);
			Directory.SetCurrentDirectory(folder);
		}

		static string ReadLog()
		{
			using (StreamReader reader = new StreamReader(new FileStream(LogFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
				return reader.ReadToEnd();
		}

		[Fact]
		public void EachStaticLoggerAppendsItsMessage()
		{
			ErrorLogger.Log("a;");
			ErrorLogger1Bis.Log("b;");
			ErrorLogger2.Log("c;");
			ErrorLogger3.Log("d;");
			Assert.Equal("a;b;c;d;", ReadLog());
			// The site's requests log through ErrorLogger3 at the same time.
			Parallel.For(0, 1000, i => ErrorLogger3.Log("e"));
			Assert.Equal("a;b;c;d;" + new string('e', 1000), ReadLog());
		}

		[Fact]
		public void ErrorLogger1AppendsEveryCallOfOneInstance()
		{
			ErrorLogger.Log("before;");
			ErrorLogger1 logger = new ErrorLogger1();
			logger.Log("first;");
			logger.Log("second;");
			Assert.Equal("before;first;second;", ReadLog());
		}

		[Fact]
		public void ErrorLogger4ReturnsTheMessageAndWritesNothing()
		{
			Assert.Equal("m ErrorLogger4 sans fichier", ErrorLogger4.Log("m "));
			Assert.False(File.Exists(LogFile));
		}
	}
}
