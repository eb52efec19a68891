/*
 * Byte-array extension helpers: one writes the first entry of an in-memory ZIP archive to a path,
 * one writes every entry to paths built from a base file name plus each entry's suffix, and one
 * GZip-compresses a buffer. Token only carries three strings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;

namespace Sage.fcs.apifmt
{
    internal static class JsonHelpers
    {
        public static void UnzipInFile(this byte[] bytes, string p_sFile)
        {
            using (var memStream = new MemoryStream(bytes))
            {
                ZipArchive zipArchive = new ZipArchive(memStream);
                // Only entry 0 is written, overwriting p_sFile if it exists; an archive with no
                // entries makes this indexer throw.
                zipArchive.Entries[0].ExtractToFile(p_sFile, true);
            }
        }

        public static void UnzipInFiles(this byte[] bytes, string p_sFile)
        {
            string sFILNAM = "";
            // The extension is stripped only when the last dot falls after the last backslash:
            // C:\out\pay.txt gives C:\out\pay, but C:\my.dir\pay keeps the whole path.
            int iPos = p_sFile.LastIndexOf('.');
            int iPosBS = p_sFile.LastIndexOf('\\');

            if (iPos == -1)
            {
                sFILNAM = p_sFile;
            }
            else if (iPos < iPosBS)
            {
                sFILNAM = p_sFile;
            }
            else
            {
                sFILNAM = p_sFile.Substring(0, iPos);
            }

            string sOutFile = "";

            using (var memStream = new MemoryStream(bytes))
            {
                ZipArchive zipArchive = new ZipArchive(memStream);

                for (int i = 0; i < zipArchive.Entries.Count; i++)
                {
                    // .ERR entries are named from the full p_sFile, so C:\out\pay.txt yields
                    // C:\out\pay.txt.ERR.
                    if (zipArchive.Entries[i].Name.EndsWith(".ERR"))
                    {
                        sOutFile = p_sFile + ".ERR";
                    }
                    else
                    {
                        // The suffix starts at the entry's first dot, so pay.b.out gives .b.out; a
                        // name without a dot is appended whole.
                        iPos = zipArchive.Entries[i].Name.IndexOf(".");
                        string sSuffix = iPos != -1 ? zipArchive.Entries[i].Name.Substring(iPos) : zipArchive.Entries[i].Name;

                        // The exception stops the loop, so entries extracted before it stay on
                        // disk.
                        if (sSuffix.IndexOfAny(new[] { '\\', '/', ':' }) != -1)
                        {
                            throw new InvalidDataException("Invalid entry name in archive: " + zipArchive.Entries[i].Name);
                        }

                        sOutFile = sFILNAM + sSuffix;
                    }

                    zipArchive.Entries[i].ExtractToFile(sOutFile, true);
                }
            }
        }


        public static byte[] Zip(this byte[] bytes)
        {
            using (var source = new MemoryStream(bytes))
            using (var dest = new MemoryStream())
            {
                // The compressor must be disposed before dest.ToArray so the final GZip block and
                // trailer are written; disposing also closes dest, which ToArray still allows.
                using (var compressor = new GZipStream(dest, CompressionMode.Compress))
                {
                    source.CopyTo(compressor);
                }
                return dest.ToArray();
            }
        }
    }

    public class Token
    {
        public string SageAuth { get; set; }
        public string SageUsr { get; set; }
        public string SageWkGrp { get; set; }
    }
}
