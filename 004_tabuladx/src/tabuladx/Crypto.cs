using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.IO;


namespace tabuladx
{
/// <summary>
 ///Encryption/Decription class, adapted from the article "Encrypting and Decrypting Data Within XML Documents and Configuration Files" at http://dotnetslackers.com/articles/security/EncryptingAndDecryptingDataWithinXmlDocumentsAndConfigurationFiles.aspx
 /// </summary>
 public class Crypto         {
     /// <summary>
     /// Encrypts the text given to the format output by the Visual Studio RSCrypt command line tool
     /// </summary>
     /// <param name="data">Text to encrypt</param>
     /// <param name="password">Password to encrypt with</param>
     /// <returns>Encrypted text</returns>
     public static string EncryptData(string data, string password)
     {
         if (data == null) throw new ArgumentNullException("data");
         if (password == null) throw new ArgumentNullException("password");

         // Generate raw encrypted data
         byte[] rawEncryptedData = EncryptData(
                 Encoding.UTF8.GetBytes(data),
                 password,
                 PaddingMode.ISO10126
                 );


         // Convert raw encrypted data to characters that can be read and saved as text
         return Convert.ToBase64String(rawEncryptedData);

     }

     /// <summary>
     /// Decrypts the text given
     /// </summary>
     /// <param name="data">Text to decrypt</param>
     /// <param name="password">Password to decrypt with</param>
     /// <returns>Decrypted text</returns>
     public static string DecryptData(string data, string password)
     {
         if (data == null) throw new ArgumentNullException("data");
         if (password == null) throw new ArgumentNullException("password");

         // convert to byte array
         byte[] rawData = Convert.FromBase64String(data);

         // decrypt
         byte[] rawDecrypted = DecryptData(rawData, password, PaddingMode.ISO10126);

         return Encoding.UTF8.GetString(rawDecrypted);
     }

     /// <summary>
     /// Encrypts an array of data bytes
     /// </summary>
     /// <param name="data">Data to encrypt</param>
     /// <param name="password">Password to use</param>
     /// <param name="paddingMode">Padding Mode</param>
     /// <returns>Encrypted data bytes</returns>
     public static byte[] EncryptData(byte[] data, string password, PaddingMode paddingMode)
     {
         if (data == null || data.Length == 0) throw new ArgumentNullException("data");
         if (password == null) throw new ArgumentNullException("password");

         PasswordDeriveBytes PassGen = new PasswordDeriveBytes(password, Encoding.UTF8.GetBytes("Salt"));

         RijndaelManaged rm = new RijndaelManaged();
         rm.Padding = paddingMode;
         // Must use the same key and IV for to be able to decrypt. Using salt.

         ICryptoTransform ict = rm.CreateEncryptor(PassGen.GetBytes(16), PassGen.GetBytes(16));    //Create a 16 length salt bytes and IV as well

         using (MemoryStream ms = new MemoryStream())                 //Writes ICrypto and Cryptostream  to MemoryStream
         using (CryptoStream cs = new CryptoStream(ms, ict, CryptoStreamMode.Write)) // we make a stream to stream the bytes to which the ms stream memory stream will contain
         {
             cs.Write(data, 0, data.Length);                    // this is the stream to stream
             cs.FlushFinalBlock();                              // finish off with this
             return ms.ToArray();                               // converts medmorystream to array bytes and returns this array


         }

     }
     /// <summary>
     /// Decrypts an array of data
     /// </summary>
     /// <param name="data">Data to decrypt</param>
     /// <param name="password">Password to decrypt with</param>
     /// <param name="paddingMode">PaddingMode</param>
     /// <returns>Decrypted data</returns>
     public static byte[] DecryptData(byte[] data,string password, PaddingMode paddingMode)
     {

         if (data == null || data.Length == 0) throw new ArgumentNullException("data");
         if (password == null) throw new ArgumentNullException("password");


         PasswordDeriveBytes PassGen = new PasswordDeriveBytes(password, Encoding.UTF8.GetBytes("Salt"));

         RijndaelManaged rm = new RijndaelManaged();
         rm.Padding = paddingMode;
         // Must use the same key and IV for to be able to decrypt. Using salt.

         ICryptoTransform ict = rm.CreateDecryptor(PassGen.GetBytes(16), PassGen.GetBytes(16));    //Create a 16 length salt bytes and IV as well


         using (MemoryStream ms = new MemoryStream(data))                 //Writes ICrypto and Cryptostream  to MemoryStream
         using (CryptoStream cs = new CryptoStream(ms, ict, CryptoStreamMode.Read))
         {
             byte[] rawData = new byte[data.Length];
             int decryptedByteCount = 0, readCount;
             while ((readCount = cs.Read(rawData, decryptedByteCount, rawData.Length - decryptedByteCount)) > 0)
                 decryptedByteCount += readCount;

             if (decryptedByteCount < rawData.Length)
             {
                 // Trim the array
                 byte[] trimmedBytes = new byte[decryptedByteCount];
                 System.Buffer.BlockCopy(rawData, 0, trimmedBytes, 0, decryptedByteCount);
                 return trimmedBytes;
             }
             else
             {
                 return rawData;
             }
         }
     }
 }
}
