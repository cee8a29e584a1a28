/*
 * These tests drive the converter executable as a child process over stdin and stdout using framed
 * messages. A request is an ASCII "LEN:<n>\n" header followed by n bytes of UTF-8 CodeDom layout
 * source, and a success reply is "OKLEN:<n>\n" followed by n bytes of XML. Run writes the whole
 * request, closes stdin and reads all of stdout before waiting for exit. Each successful reply is
 * loaded into a fresh XtraReport to check that labels, group fields, styles, fonts and parameters
 * survive the conversion. Input without a layout, or with a wrong header, must give exit code 1
 * and no output.
 */
using System.Linq;
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Xunit;

public class ConverterTests
{
    /// <summary>
    /// A minimal InitializeComponent body: a detail band holding one label whose Text is "Amount".
    /// Other tests build variants by exact string replacement, so the fragments they replace must
    /// stay in this text verbatim.
    /// </summary>
    const string CodeDom =
        "/// <XRTypeInfo>\n/// </XRTypeInfo>\nnamespace XtraReportSerialization {\n" +
        " public class Sales : DevExpress.XtraReports.UI.XtraReport {\n  private void InitializeComponent() {\n" +
        "   this.Detail = new DevExpress.XtraReports.UI.DetailBand();\n" +
        "   this.xrLabel1 = new DevExpress.XtraReports.UI.XRLabel();\n" +
        "   this.Detail.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {\n   this.xrLabel1});\n" +
        "   this.xrLabel1.Text = \"Amount\";\n" +
        "   this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {\n   this.Detail});\n  }\n }\n}\n";

    // Runs RepConverter_4_8.exe --once as 003's RepXConversion.ConvertOnce does, or with the flags given.
    static (int code, byte[] output) Run(byte[] input, string flags = "--once")
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RepConverter_4_8.exe");
        // Type.GetType("Mono.Runtime") is non-null only under Mono, where the .exe is started
        // through mono with the quoted exe path as its first argument.
        bool mono = Type.GetType("Mono.Runtime") != null;
        var psi = new ProcessStartInfo(mono ? "mono" : exe, (mono ? "\"" + exe + "\" " : "") + flags)
        {
            UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
        };
        using (var p = Process.Start(psi))
        {
            // Raw bytes go to the base stream so the bytes sent are exactly the bytes the LEN
            // header counts.
            p.StandardInput.BaseStream.Write(input, 0, input.Length);
            // Closing stdin marks end of input; in looping mode the converter would otherwise wait
            // for another request and the read below would block.
            p.StandardInput.Close();
            var ms = new MemoryStream();
            p.StandardOutput.BaseStream.CopyTo(ms);
            p.WaitForExit();
            return (p.ExitCode, ms.ToArray());
        }
    }

    [Fact]
    public void CodeDomLayoutComesBackAsXmlLayout()
    {
        byte[] payload = Encoding.UTF8.GetBytes(CodeDom);
        // The length counts UTF-8 bytes, not characters; a 500-byte payload is preceded by
        // "LEN:500\n".
        var request = Encoding.ASCII.GetBytes("LEN:" + payload.Length + "\n").Concat(payload).ToArray();
        var (code, output) = Run(request);
        string text = Encoding.UTF8.GetString(output);
        int nl = text.IndexOf('\n');
        Assert.Equal(0, code);
        Assert.StartsWith("OKLEN:", text);
        string xml = text.Substring(nl + 1);
        // "OKLEN:" is 6 characters, so for "OKLEN:1234\n" nl is 10 and Substring(6, 4) gives
        // "1234", which must equal the UTF-8 byte count of everything after the newline.
        Assert.Equal(int.Parse(text.Substring(6, nl - 6)), Encoding.UTF8.GetByteCount(xml));
        var report = new DevExpress.XtraReports.UI.XtraReport();
        report.LoadLayout(new MemoryStream(Encoding.UTF8.GetBytes(xml)));
        Assert.Equal("Amount", report.Bands["Detail"].Controls["xrLabel1"].Text);
    }

    [Fact]
    public void OldLayoutKeepsGroupStyleFontAndTypedParameterAndTextWithNoLayoutFails()
    {
        // The first Replace swaps the label's Text line for a group header, a style, a font, a
        // typed parameter and their registrations; the second adds GroupHeader1 to the
        // Bands.AddRange list so the group band is part of the report.
        string old = CodeDom.Replace("   this.xrLabel1.Text = \"Amount\";\n",
            "   this.GroupHeader1 = new DevExpress.XtraReports.UI.GroupHeaderBand();\n   this.Title = new DevExpress.XtraReports.UI.XRControlStyle();\n" +
            "   this.pYear = new DevExpress.XtraReports.Parameters.Parameter();\n" +
            "   this.GroupHeader1.GroupFields.AddRange(new DevExpress.XtraReports.UI.GroupField[] {\n   new DevExpress.XtraReports.UI.GroupField(\"Region\", DevExpress.XtraReports.UI.XRColumnSortOrder.Descending)});\n" +
            "   this.xrLabel1.Font = new System.Drawing.Font(\"Times New Roman\", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));\n" +
            "   this.xrLabel1.StyleName = \"Title\";\n   this.Title.ForeColor = System.Drawing.Color.Maroon;\n   this.Title.Name = \"Title\";\n" +
            "   this.pYear.Name = \"pYear\";\n   this.pYear.Type = typeof(int);\n   this.pYear.Value = 2024;\n" +
            "   this.Parameters.AddRange(new DevExpress.XtraReports.Parameters.Parameter[] {\n   this.pYear});\n" +
            "   this.StyleSheet.AddRange(new DevExpress.XtraReports.UI.XRControlStyle[] {\n   this.Title});\n").Replace("this.Detail});", "this.Detail,\n   this.GroupHeader1});");
        byte[] payload = Encoding.UTF8.GetBytes(old);
        var (code, output) = Run(Encoding.ASCII.GetBytes("LEN:" + payload.Length + "\n").Concat(payload).ToArray());
        string text = Encoding.UTF8.GetString(output);
        Assert.Equal(0, code);
        var report = new DevExpress.XtraReports.UI.XtraReport();
        report.LoadLayout(new MemoryStream(Encoding.UTF8.GetBytes(text.Substring(text.IndexOf('\n') + 1))));
        var group = (DevExpress.XtraReports.UI.GroupHeaderBand)report.Bands["GroupHeader1"];
        Assert.Equal("Region", group.GroupFields[0].FieldName);
        Assert.Equal(DevExpress.XtraReports.UI.XRColumnSortOrder.Descending, group.GroupFields[0].SortOrder);
        var label = report.Bands["Detail"].Controls["xrLabel1"];
        // ARGB values are compared because Color equality also compares how the color was named,
        // and a color read back from XML need not be the named Maroon.
        Assert.Equal(System.Drawing.Color.Maroon.ToArgb(), report.StyleSheet[label.StyleName].ForeColor.ToArgb());
        Assert.Equal("Times New Roman", label.Font.OriginalFontName);
        Assert.Equal(14.25f, label.Font.Size);
        Assert.Equal(2024, report.Parameters["pYear"].Value);

        // Text with no layout in it must fail with exit code 1 and write nothing to stdout.
        payload = Encoding.UTF8.GetBytes("hello, no layout");
        (code, output) = Run(Encoding.ASCII.GetBytes("LEN:" + payload.Length + "\n").Concat(payload).ToArray());
        Assert.Equal(1, code);
        Assert.Empty(output);
    }

    [Fact]
    public void WithoutOnceEachRequestIsAnsweredUntilStdinCloses()
    {
        byte[] payload = Encoding.UTF8.GetBytes(CodeDom);
        var request = Encoding.ASCII.GetBytes("LEN:" + payload.Length + "\n").Concat(payload).ToArray();
        // An empty flag string runs without --once, so both concatenated requests are answered;
        // splitting on "OKLEN:" gives one more piece than there are replies.
        var (code, output) = Run(request.Concat(request).ToArray(), "");
        Assert.Equal(0, code);
        Assert.Equal(2, Encoding.UTF8.GetString(output).Split(new[] { "OKLEN:" }, StringSplitOptions.None).Length - 1);
    }

    [Fact]
    public void WrongHeaderExitsWithOne()
    {
        // A header that does not begin with "LEN:" is rejected with exit code 1 before any reply
        // is written.
        var (code, output) = Run(Encoding.ASCII.GetBytes("SIZE:3\nabc"));
        Assert.Equal(1, code);
        Assert.Empty(output);
    }
}
