/*
 * Sends a log file as a bug report over HTTP. ConnectSystem first has ForgotSystem zip the file in
 * memory and wrap it as base64 MIME text. It then builds a multipart form body by hand, one part
 * per field through IncludeSystem, and posts it with WebClient. Results come back as
 * Utils.ERetcode values rather than exceptions.
 */
using SharpCompress.Archives;
using SharpCompress.Archives.Zip;
using SharpCompress.Common;
using System;
using System.IO;
using System.Net;
using System.Text;

namespace DocuFreezer.Dictionaries
{
    public static class PredicateService
    {
        /// <summary>
        /// Appends one form part named frmparam[field]; the boundary text must match the
        /// Content-Type header and the closing marker in ConnectSystem.
        /// </summary>
        static void IncludeSystem(ref string data, string field, string value)
        {
            data += $"--AaB03x\r\n";
            data += $"Content-Disposition: form-data; name=\"frmparam[{field}]\"\r\n\r\n";
            data += $"{value}\r\n";
        }

        /// <summary>
        /// Returns the zip step's code unchanged when it fails; any upload exception or empty reply
        /// becomes rc_InetError.
        /// </summary>
        public static Utils.ERetcode ConnectSystem(string logPath, string url, string category, int majorVersion, int minorVersion)
        {
            string file = "";
            // The zip must succeed before any network call is made; on failure its code is
            // returned as is.
            var r = ForgotSystem(logPath, ref file);
            if (r != Utils.ERetcode.rc_Ok)
            {
                return r;
            }

            try
            {
                using (var wc = new WebClient())
                {
                    wc.Headers[HttpRequestHeader.ContentType] = "multipart/form-data; boundary=AaB03x";

                    string data = "";
                    IncludeSystem(ref data, "Name", "Jonh Due");
                    IncludeSystem(ref data, "Email", "bugreport@mail.example");

                    var now = DateTime.Now;
                    // The subject is the category in brackets followed by a fourteen-digit local
                    // timestamp: a four-digit year, then month, day, hour, minute and second, each
                    // zero-padded to two digits.
                    var topic = $"[{category}] {now.Year:0000}{now.Month:00}{now.Day:00}{now.Hour:00}{now.Minute:00}{now.Second:00}";
                    IncludeSystem(ref data, "Subject", topic);
                    // The message field carries the whole MIME attachment text built by
                    // ForgotSystem.
                    IncludeSystem(ref data, "Message", file ?? "");
                    IncludeSystem(ref data, "Version", $"{majorVersion}.{minorVersion}");
                    IncludeSystem(ref data, "OS", OSVersionInfo.DisplayName ?? "");
                    IncludeSystem(ref data, "bit", Environment.Is64BitOperatingSystem ? "64" : "32");
                    IncludeSystem(ref data, "Category", "general");
                    // The closing boundary with trailing dashes ends the multipart body.
                    data += "--AaB03x--\r\n";

                    // ASCII encoding replaces any non-ASCII character in the fields with '?'.
                    var res = wc.UploadData(url, "POST", Encoding.ASCII.GetBytes(data));

                    // An empty reply counts as a failed send and is mapped to rc_InetError by the
                    // catch below.
                    if (res.Length == 0)
                    {
                        throw new Exception("null");
                    }
                }
            }
            catch
            {
                return Utils.ERetcode.rc_InetError;
            }

            return Utils.ERetcode.rc_Ok;
        }

        /// <summary>
        /// Zips the single file in memory and sets out_attach_file to a base64 MIME attachment; any
        /// exception yields rc_ReadError and leaves out_attach_file unchanged.
        /// </summary>
        static Utils.ERetcode ForgotSystem(string path, ref string out_attach_file)
        {
            try
            {
                byte[] bytedata = null;

                using (var archive = ZipArchive.Create())
                {
                    // The entry is named by the file name alone, and its content is read from
                    // disk; a read failure lands in the catch below.
                    archive.AddEntry(Path.GetFileName(path), new FileInfo(path));

                    using (var stream = new MemoryStream())
                    {
                        archive.SaveTo(stream);

                        // An empty archive leaves bytedata null, which returns rc_ReadError.
                        if (stream.Length > 0)
                        {
                            bytedata = new byte[stream.Length];
                            // SaveTo leaves the position at the end, so without this rewind the
                            // read would copy no bytes.
                            stream.Position = 0;
                            stream.Read(bytedata, 0, (int)stream.Length);
                        }
                    }
                }

                if (bytedata == null)
                {
                    return Utils.ERetcode.rc_ReadError;
                }

                // Base64 with line breaks keeps the attachment text in short lines.
                out_attach_file = "MIME-Version: 1.0\r\n" +
                    "Content-Type: application/octet-stream; name=\"Bug_Report.zip\"\r\n" +
                    "Content-Transfer-Encoding: base64\r\n" +
                    "Content-Disposition: attachment; filename=\"Bug_Report.zip\"\r\n\r\n" +
                    Convert.ToBase64String(bytedata, Base64FormattingOptions.InsertLineBreaks);
            }
            catch
            {
                return Utils.ERetcode.rc_ReadError;
            }

            return Utils.ERetcode.rc_Ok;
        }
    }
}
