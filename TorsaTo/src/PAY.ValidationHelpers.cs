/*
 * Provides validation attributes for request values, a plain request type with string fields, and
 * extension helpers that compress and decompress data. The two list attributes accept null, call
 * ToString on any other value and look for it in a fixed array of strings. They differ only in
 * whether letter case matters. The helpers build zip archives from files, gzip strings or files
 * into byte arrays, and turn gzip bytes back into temp files or zip bytes into a folder. One unzip
 * overload can also add a UTF-8 BOM to its output file.
 */
using DevTrends.WCFDataAnnotations;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Text;
using System.Data;
using SwaggerWcf.Attributes;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.Runtime.ExceptionServices;
using System.Security;
using System.Web;
using System.IO;
using System.IO.Compression;
using System.ServiceModel.Web;


namespace TorsaTo
{
    public partial class PAY : IPAY
    {
    }

    /// <summary>
    /// Validates that the value is in the list specified in the constructor.
    /// </summary>
    public class EnsureElementInListAttribute : ValidationAttribute
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="EnsureElementInListAttribute"/> class.
        /// </summary>
        /// <param name="list">List of strings.</param>
        public EnsureElementInListAttribute(params string[] list)
        {
            // The array is kept as given, so with no arguments it is empty and every non-null
            // value fails.
            _list = list;
        }

        /// <summary>
        /// Determines whether the specified value is valid.
        /// </summary>
        /// <param name="value"/>The value.
        /// <returns>
        ///   <c>true</c> if the specified value is valid; otherwise, <c>false</c>.
        /// </returns>
        public override bool IsValid(object value)
        {
            // A null value passes, so this attribute does not make a field required.
            if (value == null)
            {
                return true;
            }

            // The match ignores case under the current culture, so with a list of "A" and "B" the
            // value "a" passes.
            return Array.Exists(_list, s => s.Equals(value.ToString(), StringComparison.CurrentCultureIgnoreCase));
        }

        private readonly string[] _list;
    }


    /// <summary>
    /// Works the same as EnsureElementInListAttribute, except that the match is case-sensitive.
    /// </summary>
    public class EnsureElementInListCaseAttribute : ValidationAttribute
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="EnsureElementInListCaseAttribute"/> class.
        /// </summary>
        /// <param name="list">List of strings.</param>
        public EnsureElementInListCaseAttribute(string[] list)
        {
            _list = list;
        }

        /// <summary>
        /// Determines whether the specified value is valid.
        /// </summary>
        /// <param name="value"/>The value.
        /// <returns>
        ///   <c>true</c> if the specified value is valid; otherwise, <c>false</c>.
        /// </returns>
        public override bool IsValid(object value)
        {
            if (value == null)
            {
                return true;
            }

            // The match is ordinal and case-sensitive, so with a list of "A" the value "a" fails.
            return Array.Exists(_list, s => s.Equals(value.ToString()));
        }

        private readonly string[] _list;
    }

    /// <summary>
    /// Each field is a plain string, so a value passes through unchanged and any check falls to
    /// validation attributes.
    /// </summary>
    public class PayRequest
    {
        public string file;
        public string origin;
        public string nbroftrn;
        public string mode;
        public string enrichment;
    }



    public class ValidationFault
    {
        /// <summary>
        /// The constructor is private, so only the type itself can create instances.
        /// </summary>
        private ValidationFault() { }
    }

    #region
    internal static class JsonHelpers {


        /// <summary>
        /// Either create an zip file, or add the file inside to it, passed as list
        /// </summary>
        public static string ZipInFile(this List<string> p_listFilePathToCompress) {

            // The path stays empty until the first file is handled, so an empty list returns an
            // empty string.
            string strZipPath = "";

            foreach (var strFilePathToCompress in p_listFilePathToCompress) {
                // The first file sets the archive path and is written into a new archive, which
                // overwrites any existing file of that name.
                if (string.IsNullOrEmpty(strZipPath)) {
                    FileInfo fileToCompress = new FileInfo(strFilePathToCompress);
                    // For example, C:\data\a.txt gives the archive C:\data\a.txt.zip.
                    strZipPath = fileToCompress.FullName + ".zip";
                    using (FileStream fileStreamToAdd = new FileStream(strZipPath, FileMode.Create))
                    using (ZipArchive zip = new ZipArchive(fileStreamToAdd, ZipArchiveMode.Create)) {
                        // The entry is named by file name only, without its folders.
                        zip.CreateEntryFromFile(fileToCompress.FullName, fileToCompress.Name);
                    }
                } else {
                    // Each later file reopens the same archive in Update mode and is appended to
                    // it.
                    using (ZipArchive zip = System.IO.Compression.ZipFile.Open(strZipPath, ZipArchiveMode.Update)) {
                        FileInfo fileToCompress = new FileInfo(strFilePathToCompress);
                        zip.CreateEntryFromFile(fileToCompress.FullName, fileToCompress.Name);
                    }
                }
            }

            return strZipPath;
        }

        public static byte[] Zip(this string str)
        {
            using (var input = new MemoryStream(Encoding.UTF8.GetBytes(str)))
            using (var output = new MemoryStream())
            {
                // The gzip stream must be disposed before ToArray, since disposing it writes the
                // last compressed block into output.
                using (var gzip = new GZipStream(output, CompressionMode.Compress))
                    input.CopyTo(gzip);
                return output.ToArray();
            }
        }

        public static byte[] ZipFromFile(this string p_strFilePath)
        {

            using (var input = File.OpenRead(p_strFilePath))
            using (var output = new MemoryStream())
            {
                // The inner using closes the gzip stream first, so the returned bytes are
                // complete.
                using (var gzip = new GZipStream(output, CompressionMode.Compress))
                    input.CopyTo(gzip);
                return output.ToArray();
            }

        }

        public static String UnzipInFile(this byte[] bytes)
        {
            try
            {
                // GetTempFileName creates a unique empty file, and File.Create below then
                // overwrites it with the decompressed bytes.
                string strPath = Path.GetTempFileName();
                using (var compressedStream = new MemoryStream(bytes))
                using (var resultStream = File.Create(strPath))
                using (var zipStream = new GZipStream(compressedStream, CompressionMode.Decompress))
                    zipStream.CopyTo(resultStream);
                return strPath;
            }
            catch (Exception err)
            {
                // The exception is tagged with this method as its source and then thrown again.
                err.Source = "[JsonHelpers/UnzipInFile()]";
                throw err;
            }
        }

      public static string UnzipInFile(this byte[] bytes, string p_strPrefix, string p_strExt, bool p_blnWithBOM=false) {
        try {

                // The name comes only from the prefix and extension, so a second call with the
                // same values overwrites the earlier file.
                string strPath = Path.GetTempPath() + p_strPrefix + "_file." + p_strExt;
                using (var compressedStream = new MemoryStream(bytes))
                using (var resultStream = File.Create(strPath))
                using (var zipStream = new GZipStream(compressedStream, CompressionMode.Decompress))
                    zipStream.CopyTo(resultStream);

              // ---------------------------------------------------
              // The file may arrive with or without BOM. A UTF-8 BOM is added
              // when the content holds characters outside the single-byte range

              if (p_blnWithBOM) {
                byte[] bom = new byte[3];
                using (System.IO.FileStream fs = new System.IO.FileStream(strPath, System.IO.FileMode.Open))
                {
                  fs.Position = 0;
                  int read = 0;
                  do
                  {
                    // The loop stops after three bytes or at end of stream, so for a file shorter
                    // than three bytes the unread slots stay zero and cannot match a BOM.
                    read += fs.Read(bom, read, 3 - read);
                    //Make sure we didn't hit End of Stream
                  } while (read != 3 && fs.Position < fs.Length);
                }

                // EF BB BF is the UTF-8 BOM, and a file that already starts with it is left
                // unchanged.
                if (!(bom[0] == 0xef && bom[1] == 0xbb && bom[2] == 0xbf))
                {
                  //there was no file bom
                  string tempPath = Path.GetTempPath() + p_strPrefix + "_file." + p_strExt + ".tmp";
                  // Counts the characters read as UTF-8, where a multi-byte sequence yields one
                  // character.
                  int intCountBOM = 0;
                  using (System.IO.StreamReader srCountBOM = new StreamReader(strPath, Encoding.UTF8, false))
                  {
                    int read;
                    char[] charbuf = new char[128 * 1024];

                    while ((read = srCountBOM.ReadBlock(charbuf, 0, charbuf.Length)) > 0)
                    {
                      intCountBOM += read;
                    }
                  }
                  // Counts the characters read with the system default encoding, for comparison
                  // with the UTF-8 count.
                  int intCount = 0;
                  using (System.IO.StreamReader srCount = new StreamReader(strPath, Encoding.Default, false))
                  {
                    int read;
                    char[] charbuf = new char[128 * 1024];

                    while ((read = srCount.ReadBlock(charbuf, 0, charbuf.Length)) > 0)
                    {
                      intCount += read;
                    }
                  }

                  // If the counts differ, the bytes hold multi-byte UTF-8 sequences. For example,
                  // é is stored as the two bytes C3 A9, which UTF-8 reads as one character but a
                  // single-byte encoding reads as two.
                  if (intCountBOM != intCount) {
                    using (System.IO.FileStream fs = System.IO.File.Create(tempPath))
                    {
                      // The temp file gets the UTF-8 preamble first, and then the original bytes
                      // are copied after it.
                      byte[] preamble = new System.Text.UTF8Encoding(true).GetPreamble();
                      fs.Write(preamble, 0, preamble.Length);
                      //read the source file and write to the destination file.

                      using (System.IO.FileStream fsSource = new System.IO.FileStream(strPath, System.IO.FileMode.Open,
                          System.IO.FileAccess.Read, System.IO.FileShare.Read))
                      {
                        fsSource.CopyTo(fs);
                      }
                    }
                    //now replace the original file with the temporary file
                    System.IO.File.Replace(tempPath, strPath, null);
                  }
                }
              }
            return strPath;

        } catch (Exception err) {
            err.Source = "[JsonHelpers/UnzipInFile()]";
            throw err;
        }
    }

        /// <summary>
        /// The bytes must hold a zip archive, not gzip data like the UnzipInFile methods take.
        /// </summary>
        public static void UnzipInPath(this byte[] bytes, string p_PathToExtract) {

            using (var stream = new MemoryStream(bytes))
                ZipFileExtensions.ExtractToDirectory(new ZipArchive(stream), p_PathToExtract);
        }
    }

    #endregion
}
