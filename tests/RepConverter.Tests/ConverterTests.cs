using System.Linq;
using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Xunit;

public class ConverterTests
{
    const string CodeDom =
        "/// <XRTypeInfo>\n/// </XRTypeInfo>\nnamespace XtraReportSerialization {\n" +
        " public class Sales : DevExpress.XtraReports.UI.XtraReport {\n  private void InitializeComponent() {\n" +
        "   this.Detail = new DevExpress.XtraReports.UI.DetailBand();\n" +
        "   this.xrLabel1 = new DevExpress.XtraReports.UI.XRLabel();\n" +
        "   this.Detail.Controls.AddRange(new DevExpress.XtraReports.UI.XRControl[] {\n   this.xrLabel1});\n" +
        "   this.xrLabel1.Text = \"Amount\";\n" +
        "   this.Bands.AddRange(new DevExpress.XtraReports.UI.Band[] {\n   this.Detail});\n  }\n }\n}\n";

    // Runs RepConverter_4_8.exe --once as 003's RepXConversion.ConvertOnce does.
    static (int code, byte[] output) Run(byte[] input)
    {
        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RepConverter_4_8.exe");
        bool mono = Type.GetType("Mono.Runtime") != null;
        var psi = new ProcessStartInfo(mono ? "mono" : exe, (mono ? "\"" + exe + "\" " : "") + "--once")
        {
            UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true
        };
        using (var p = Process.Start(psi))
        {
            p.StandardInput.BaseStream.Write(input, 0, input.Length);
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
        var request = Encoding.ASCII.GetBytes("LEN:" + payload.Length + "\n").Concat(payload).ToArray();
        var (code, output) = Run(request);
        string text = Encoding.UTF8.GetString(output);
        int nl = text.IndexOf('\n');
        Assert.Equal(0, code);
        Assert.StartsWith("OKLEN:", text);
        string xml = text.Substring(nl + 1);
        Assert.Equal(int.Parse(text.Substring(6, nl - 6)), Encoding.UTF8.GetByteCount(xml));
        var report = new DevExpress.XtraReports.UI.XtraReport();
        report.LoadLayout(new MemoryStream(Encoding.UTF8.GetBytes(xml)));
        Assert.Equal("Amount", report.Bands["Detail"].Controls["xrLabel1"].Text);
    }

    [Fact]
    public void WrongHeaderExitsWithOne()
    {
        var (code, output) = Run(Encoding.ASCII.GetBytes("SIZE:3\nabc"));
        Assert.Equal(1, code);
        Assert.Empty(output);
    }
}
