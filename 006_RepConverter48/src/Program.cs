/*
 * Runs as a child process that turns report layouts received on stdin into XtraReport XML on
 * stdout. Main reads a length-prefixed header, reads exactly that many bytes, decodes them as
 * UTF-8, loads them into an XtraReport and writes its XML layout back with a length-prefixed
 * reply. Without --once it keeps serving requests until stdin ends; any exception goes to stderr
 * and the process exits with code 1.
 */
using DevExpress.XtraReports;
using DevExpress.XtraReports.UI;
using System;
using System.IO;
using System.Text;

namespace RepConverter_4_8
{
    internal class Program
    {
        // Protocol:
        //  IN:  "LEN:" + length + "\n" + CodeDom .repx bytes
        //  OUT: "OKLEN:" + length + "\n" + XtraReport XML bytes
        //  On failure: exit code 1; no OKLEN.

        static int Main(string[] args)
        {
            // Set once, before the loop, so that every later LoadLayout call may deserialize
            // CodeDom layouts.
            DevExpress.XtraReports.Configuration.Settings
                .Default
                .AllowCodeDomLayoutDeserialization = true;

            bool once = args.Length > 0 &&
                        args[0].Equals("--once", StringComparison.OrdinalIgnoreCase);

            try
            {
                Stream stdin = Console.OpenStandardInput();
                Stream stdout = Console.OpenStandardOutput();

                do
                {
                    string header = ReadLineAscii(stdin);
                    if (header == null)
                        return 0; // parent closed stdin

                    // Case is ignored, so "len:" also passes; any other header ends the process
                    // through the catch.
                    if (!header.StartsWith("LEN:", StringComparison.OrdinalIgnoreCase))
                        throw new Exception("Bad header: " + header);

                    // Trim allows "LEN: 12 \n" to give 12; a non-numeric or overflowing value
                    // makes int.Parse throw, and a negative one makes the array allocation throw.
                    int len = int.Parse(header.Substring(4).Trim());
                    byte[] inBytes = ReadExactBytes(stdin, len);

                    string codeDomText = Encoding.UTF8.GetString(inBytes);

                    string xtraReportXml = ConvertToXml(codeDomText);

                    byte[] outBytes = Encoding.UTF8.GetBytes(xtraReportXml);
                    // The length counts UTF-8 bytes rather than characters, so "é" adds 2.
                    byte[] outHeader = Encoding.ASCII.GetBytes($"OKLEN:{outBytes.Length}\n");

                    stdout.Write(outHeader, 0, outHeader.Length);
                    stdout.Write(outBytes, 0, outBytes.Length);
                    // Flushing lets the parent read the whole reply before it sends the next
                    // request.
                    stdout.Flush();
                }
                while (!once);

                return 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.ToString());
                return 1;
            }
        }

        private static string ReadLineAscii(Stream s)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                while (true)
                {
                    // Reading byte by byte consumes nothing past the newline, so ReadExactBytes
                    // starts exactly at the payload.
                    int b = s.ReadByte();
                    // End of stream gives null even when part of a header was already read.
                    if (b < 0)
                        return null;

                    if (b == '\n')
                        break;

                    // Dropping '\r' lets CRLF-terminated headers parse too.
                    if (b != '\r')
                        ms.WriteByte((byte)b);
                }

                return Encoding.ASCII.GetString(ms.ToArray());
            }
        }

        private static byte[] ReadExactBytes(Stream s, int len)
        {
            byte[] data = new byte[len];
            int offset = 0;

            while (offset < len)
            {
                // Read may return fewer bytes than requested, so the loop accumulates them; for
                // len 10, reads of 6 and then 4 fill the buffer.
                int n = s.Read(data, offset, len - offset);
                if (n <= 0)
                    throw new EndOfStreamException("Unexpected EOF.");
                offset += n;
            }

            return data;
        }

        private static string ConvertToXml(string codeDomText)
        {
            XtraReport report = new XtraReport();

            using (MemoryStream inMs = new MemoryStream(Encoding.UTF8.GetBytes(codeDomText)))
            {
                report.LoadLayout(inMs);
            }

            using (MemoryStream outMs = new MemoryStream())
            {
                report.SaveLayoutToXml(outMs);
                return Encoding.UTF8.GetString(outMs.ToArray());
            }
        }
    }
}
