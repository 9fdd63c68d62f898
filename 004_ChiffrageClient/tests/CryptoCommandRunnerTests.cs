/*
 * Tests the command-line encryption program end to end by launching its built executable under
 * mono as a separate process for each command. Every test instance gets its own empty temporary
 * folder as working directory, so the relative file names passed as arguments are created and read
 * there. Run returns only standard output, and the tests check results through the files written.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace ChiffrageClient.Tests
{
	// Runs the built program under mono with the arguments a user types.
	public class CryptoCommandRunnerTests
	{
		/// <summary>
		/// xUnit builds a new instance for each test, so each test gets a folder of its own.
		/// </summary>
		readonly string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

		public CryptoCommandRunnerTests()
		{
			Directory.CreateDirectory(folder);
		}

		string Run(params string[] args)
		{
			string program = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ChiffrageClient.exe");
			// Arguments are joined with single spaces, so a file name containing a space would
			// arrive as two arguments.
			ProcessStartInfo start = new ProcessStartInfo("mono", program + " " + string.Join(" ", args));
			start.UseShellExecute = false;
			start.RedirectStandardOutput = true;
			start.WorkingDirectory = folder;
			using (Process process = Process.Start(start))
			{
				// Output is read to the end before waiting, so a full output pipe cannot block the
				// child while this side waits.
				string output = process.StandardOutput.ReadToEnd();
				process.WaitForExit();
				return output;
			}
		}

		byte[] Read(string name)
		{
			return File.ReadAllBytes(Path.Combine(folder, name));
		}

		[Fact]
		public void EncryptThenDecryptGivesBackThePlainFile()
		{
			byte[] plain = new byte[1000];
			new Random(1).NextBytes(plain);
			File.WriteAllBytes(Path.Combine(folder, "plain"), plain);
			Run("/G", "key");
			Assert.Equal(32, Read("key").Length);
			Run("/E", "plain", "encrypted", "key");
			Assert.NotEqual(plain, Read("encrypted"));
			Run("/D", "encrypted", "decrypted", "key");
			Assert.Equal(plain, Read("decrypted"));
		}

		[Fact]
		public void DecryptWithAnotherKeyDoesNotGiveThePlainFile()
		{
			File.WriteAllText(Path.Combine(folder, "plain"), "a text several blocks long, to be encrypted");
			Run("/G", "key");
			Run("/G", "other");
			Run("/E", "plain", "encrypted", "key");
			Run("/D", "encrypted", "decrypted", "other");
			Assert.NotEqual(Read("plain"), Read("decrypted"));
		}

		[Fact]
		public void WrappedKeyUnwrapsToTheSameKeyFile()
		{
			Run("/G", "key");
			Run("/EK", "key", "wrapped");
			Assert.True(File.Exists(Path.Combine(folder, "wrapped.xml")));
			Assert.NotEqual(Read("key"), Read("wrapped"));
			Run("/DK", "wrapped", "unwrapped");
			Assert.Equal(Read("key"), Read("unwrapped"));
		}

		[Fact]
		public void WrongArgumentCountPrintsTheUsage()
		{
			string output = Run("/G");
			Assert.StartsWith("Bad parameters", output);
			Assert.Contains("/DK(Decrypt key with asymetric key) INKEY KeyFileName", output);
		}
	}
}
