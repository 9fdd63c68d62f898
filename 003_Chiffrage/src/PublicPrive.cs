/*
 * Encrypts and decrypts files with TripleDES and wraps the symmetric key and IV with RSA, for a
 * hybrid scheme. A symmetric key file holds the raw key bytes followed by the IV bytes, with their
 * lengths taken from a default TripleDES provider in the constructor. GenerateSymetricKey, ReadKey
 * and Encrypt produce the key and the ciphertext, CryptKey wraps the key, and DeCryptKey then
 * DeCrypt reverse it. Every method catches any exception, prints its message and returns false
 * instead of throwing.
 */
using System;
using System.IO;
using System.Security.Cryptography;
namespace Chiffrage
{
	public class PublicPrive
	{
		protected int SymetricKeysize;
		protected int SymetricIVsize;
		/// <summary>
		/// Records the default TripleDES key and IV lengths, 24 and 8 bytes, so ReadKey knows where
		/// the key ends and the IV begins in a key file.
		/// </summary>
		public PublicPrive()
		{
			TripleDESCryptoServiceProvider	mytripledes = new TripleDESCryptoServiceProvider();
			this.SymetricKeysize=mytripledes.Key.GetLength(0);
			this.SymetricIVsize=mytripledes.IV.GetLength(0);

		}
		public bool Encrypt(string inname,string outname,byte[] Key,byte[] IV)
		{
			bool resultat=true;
			try
			{
				using (FileStream fin=new FileStream(inname,FileMode.Open,FileAccess.Read))
				using (FileStream fout = new FileStream(outname, FileMode.OpenOrCreate, FileAccess.Write))
				{
					fout.SetLength(0); //truncate file 
					TripleDESCryptoServiceProvider	mytripledes = new TripleDESCryptoServiceProvider();
					CryptoStream encStream = new CryptoStream(fout,mytripledes.CreateEncryptor(Key,IV),CryptoStreamMode.Write); 
					byte[] bin = new byte[100]; 
					long rdlen = 0; 
					long totlen = fin.Length; 
					int len; 
					// Counts bytes actually read against the input length, so the loop ends once
					// the whole file has passed through, even when the last chunk is shorter than
					// 100.
					while (rdlen < totlen) 
					{
						len=fin.Read(bin, 0, 100); 
						encStream.Write(bin, 0, len); 
						rdlen = rdlen + len; 
					} 
					// Closing the CryptoStream flushes the final padded block; without it the
					// output would lack its last block.
					encStream.Close(); 
				}
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat = false;
			}
			return resultat;
		}
		public bool DeCrypt(string inname,string outname,byte[] Key,byte[] IV)
		{
			bool resultat = true;
			try
			{
				using (FileStream fin=new FileStream(inname,FileMode.Open,FileAccess.Read))
				using (FileStream fout = new FileStream(outname,FileMode.OpenOrCreate,FileAccess.Write))
				{
					fout.SetLength(0); //truncate file 
					byte[] bin = new byte[100]; 
					long rdlen = 0; 
					long totlen = fin.Length; 
					int len; 
					TripleDESCryptoServiceProvider mytripledes=new TripleDESCryptoServiceProvider();
					CryptoStream decStream = new CryptoStream(fout,mytripledes.CreateDecryptor (Key,IV),CryptoStreamMode.Write); 
					while (rdlen < totlen) 
					{
						// The 16-byte chunk size does not need to match the cipher block, since
						// the CryptoStream buffers partial blocks across writes.
						len = fin.Read(bin, 0, 16);
						decStream.Write(bin, 0, len); 
						rdlen = rdlen + len; 
					} 
					// Closing flushes the final block and strips padding, so a wrong key or IV can
					// surface here as an exception, which the catch reports as false.
					decStream.Close();                
				}
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat=false;
			}
			return resultat;
		}
		public bool CryptKey(byte[] Key,byte[] IV,string outname,string xmlkey)
		{
			bool resultat = true;
			try
			{
				byte[] encrkey,encrIV;
				// A new RSA key pair is generated on every call, and its private key is saved as
				// XML so DeCryptKey can rebuild the same pair.
				RSACryptoServiceProvider	myrsa = new RSACryptoServiceProvider();
				StreamWriter xmldoc=new StreamWriter(xmlkey); 
				xmldoc.WriteLine(myrsa.ToXmlString(true)); 
				xmldoc.Close();
				// The false flag selects PKCS#1 v1.5 padding, and each result is as long as the
				// modulus, 128 bytes for the default 1024-bit key.
				encrkey = myrsa.Encrypt(Key,false);
				encrIV = myrsa.Encrypt(IV,false);
				FileStream fout = new FileStream(outname, FileMode.OpenOrCreate, FileAccess.Write); 
				fout.SetLength(0); //truncate file 
				fout.Write(encrkey,0,encrkey.GetLength(0));
				fout.Write(encrIV,0,encrIV.GetLength(0));
				fout.Close(); 
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat=false;
			}
			return resultat;
			
		}
		public bool DeCryptKey(ref byte[] key,ref byte[] IV,string keyname,string xmlkey)
		{
			bool resultat = true;
			key=null;
			IV=null;
			try
			{
				RSACryptoServiceProvider myrsa=new RSACryptoServiceProvider(); 
				// The fixed 128-byte buffers match the two 128-byte blocks that CryptKey writes
				// back to back with its default key size.
				byte[] encrkey = new byte[128];        
				byte[] encrIV = new byte[128];        
				FileStream fin = new FileStream(keyname, FileMode.Open, FileAccess.Read); 
				fin.Read(encrkey,0, 128); 
				fin.Read(encrIV,0, 128);
				fin.Close();
				StreamReader xmldoc=new StreamReader(xmlkey); 
				// Only the first line is read, which holds the whole key because CryptKey writes
				// it with a single WriteLine.
				string s=xmldoc.ReadLine();
				xmldoc.Close();
				myrsa.FromXmlString(s);
				key=myrsa.Decrypt(encrkey,false);
				IV=myrsa.Decrypt(encrIV,false);
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat=false;
			}
			return resultat;
		}
		
		public bool ReadKey(ref byte[] key,ref byte[] IV,string inname)
		{			
			key=new byte[SymetricKeysize];
			IV=new byte[SymetricIVsize] ;
			bool resultat=true;
			try
			{
				FileStream fin=new FileStream(inname,FileMode.Open,FileAccess.Read);  
				fin.Read(key,0, SymetricKeysize); 
				fin.Read(IV,0, SymetricIVsize);
				fin.Close();				
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat=false;
			}		
			return resultat;
		}
		public bool WriteKey(byte[] key,byte[] IV,string outname)
		{
			bool resultat=true;
			try
			{
				FileStream fout = new FileStream(outname, FileMode.OpenOrCreate, FileAccess.Write); 
				fout.SetLength(0); //truncate file 		
				// Writes key then IV, the layout that ReadKey splits apart.
				fout.Write(key, 0, key.Length); 
				fout.Write(IV, 0, IV.Length);	
				fout.Close();
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat=false;
			}
			return resultat;
		}
		public bool	GenerateSymetricKey(string outname)
		{
			bool resultat = true;
			try
			{
				// A fresh provider supplies a random key and IV.
				TripleDESCryptoServiceProvider	mytripledes = new TripleDESCryptoServiceProvider();
				FileStream fout = new FileStream(outname, FileMode.OpenOrCreate, FileAccess.Write); 
				fout.SetLength(0); //truncate file 		
				fout.Write(mytripledes.Key, 0, mytripledes.Key.Length); 
				fout.Write(mytripledes.IV, 0, mytripledes.IV.Length);	
				fout.Close();
			}
			catch (Exception e)
			{
				Console.WriteLine(e.Message);
				resultat = false;
			}
			return resultat;
		}
	}
}
