/*
 * Runs one key or file operation chosen by the argument count and a case-insensitive switch. Two
 * arguments with /G write a key file, four encrypt or decrypt a file using a key file, and three
 * wrap or unwrap a key. Any other count prints usage, while an unrecognized switch does nothing.
 */
using System;
using Chiffrage;
namespace ChiffrageClient
{
	class CryptoCommandRunner
	{
	
		[STAThread]
		static void Main(string[] args)
		{
			// Both buffers are passed by ref to ReadKey or DeCryptKey before they are used.
			byte[] IV=new byte[192];
			byte[] key=new byte[192];
			PublicPrive p=new PublicPrive();
			if (args.Length==2)
			{
				/* Write Key for PublicPrive Crypting */
				if(args[0].ToUpper()=="/G")
					p.GenerateSymetricKey(args[1]);
			}
			else
			{
				if(args.Length==4)
				{
					if(args[0].ToUpper()=="/E")
					{
						// Encryption runs only when ReadKey returns true.
						if(p.ReadKey(ref key,ref IV,args[3]))
							p.Encrypt(args[1],args[2],key,IV);
					}
					if(args[0].ToUpper()=="/D")
					{
						if(p.ReadKey(ref key,ref IV,args[3]))
							p.DeCrypt(args[1],args[2],key,IV);
					}
				}
				else
				{
					if(args.Length==3)
					{
					if(args[0].ToUpper()=="/EK")
					{
						if(p.ReadKey(ref key,ref IV,args[1]))
							p.CryptKey(key,IV,args[2],args[2]+".xml");
					}
					if(args[0].ToUpper()=="/DK")
					{
						if(p.DeCryptKey(ref key,ref IV,args[1],args[1]+".xml"))
							p.WriteKey(key,IV,args[2]);
					}
					}
					else
						Console.WriteLine("Bad parameters\nUsage :\n\t/G(enerate symetric key) KeyFileName\n\t/E(ncrypt with symetric key) IN OUT KeyFileName\n\t/D(ecrypt with symetric key) IN OUT KeyFileName\n\t/EK(Encrypt key with asymetric key) INKEY OUTKey\n\t/DK(Decrypt key with asymetric key) INKEY KeyFileName\n");
				}
			}
		}
	}
}
