/*
 * Drives the running Speech site over HTTP and checks both its HTML and the audio files it leaves
 * in the run folder. Chamar plays the browser's part: it posts Default.aspx with the ASP.NET
 * hidden fields taken from an earlier response, so a test can chain posts and keep page state such
 * as the selected voice. The Default tests share one output path, and each deletes that file
 * before the post it checks.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Xunit;

/// <summary>
/// The Speech site as its host serves it (stubs/serve.sh 001_Speech/src 4630), whose working
/// folder 001_Speech/run receives the files that the pages write.
/// </summary>
public class SiteTests
{
    private const string Site = "http://127.0.0.1:4630/";
    /// <summary>
    /// Resolved four folders up from the test binaries, then into run, which is the site's working
    /// folder.
    /// </summary>
    private static readonly string Pasta = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../run"));
    /// <summary>
    /// Off Windows the backslashes are not separators, so Combine appends the whole string as one
    /// file name inside run, the same file the page creates when it writes that path relative to
    /// its working folder.
    /// </summary>
    private static readonly string Chamada = Path.Combine(Pasta, @"C:\TEMP\chamada.wav");

    [Fact]
    public void Default_ListaAsVozesInstaladas()
    {
        string pagina = new WebClient { Encoding = Encoding.UTF8 }.DownloadString(Site + "Default.aspx");

        // run/../.. is the folder that holds stubs. Each option is expected as "name (culture)",
        // built from the first two |-separated fields of vozes.txt.
        string[] vozes = File.ReadAllLines(Path.Combine(Pasta, "../../stubs/System.Speech/vozes.txt"))
            .Where(l => !l.StartsWith("#")).Select(l => l.Split('|')).Select(p => p[0] + " (" + p[1] + ")").ToArray();
        // Option values arrive HTML-encoded, so they are decoded before being compared, in order,
        // with the file's voices.
        Assert.Equal(vozes, Regex.Matches(pagina, "<option value=\"([^\"]*)\"").Cast<Match>().Select(m => HttpUtility.HtmlDecode(m.Groups[1].Value)));
    }

    [Fact]
    public void Default_ComVozEMensagem_GravaAChamada()
    {
        // Deleting first means any file read afterwards comes from this post; File.Delete does not
        // throw when the file is absent.
        File.Delete(Chamada);

        string pagina = Chamar("Heloisa (pt-BR)", "Senha 42, guichê 3");

        byte[] wav = File.ReadAllBytes(Chamada);
        Assert.Equal("RIFF", Encoding.ASCII.GetString(wav, 0, 4));
        // Canonical WAV header offsets: 22 is the channel count (1 = mono), 24 the sample rate and
        // 34 the bits per sample.
        Assert.Equal(1, BitConverter.ToInt16(wav, 22));
        Assert.Equal(44100, BitConverter.ToInt32(wav, 24));
        Assert.Equal(16, BitConverter.ToInt16(wav, 34));
        // At 44100 Hz, 16-bit mono, one second is 88200 bytes, so more than 44100 bytes means
        // roughly half a second of audio.
        Assert.True(wav.Length > 44100, "a WAV de meio segundo ou mais");

        // Clicking again with the voice left as it was.
        File.Delete(Chamada);
        // Posting the previous response keeps its view state, so the voice list should still show
        // Heloisa as selected.
        pagina = Chamar("Heloisa (pt-BR)", "Senha 43", pagina);

        Assert.True(File.Exists(Chamada), pagina);
        Assert.Contains("<option selected=\"selected\" value=\"Heloisa (pt-BR)\">", pagina);
    }

    [Fact]
    public void Default_ChamadasAoMesmoTempo_GravamSemErro()
    {
        string inicial = new WebClient { Encoding = Encoding.UTF8 }.DownloadString(Site + "Default.aspx");
        // Allows four simultaneous connections to the site; otherwise the client's per-host limit
        // would queue these posts.
        ServicePointManager.DefaultConnectionLimit = 4;

        // All four posts start from the same page and write the same file at once.
        string[] paginas = Enumerable.Range(0, 4).AsParallel().WithDegreeOfParallelism(4)
            .Select(i => Chamar("Heloisa (pt-BR)", "Senha " + i + ", paciente Maria da Silva, consultório número 2", inicial)).ToArray();

        Assert.All(paginas, pagina => Assert.StartsWith("<!DOCTYPE html>", pagina.TrimStart()));
        Assert.Equal("RIFF", Encoding.ASCII.GetString(File.ReadAllBytes(Chamada), 0, 4));
    }

    [Fact]
    public void Default_SemVoz_MostraOErroENaoGrava()
    {
        string pagina = Chamar("Heloisa (pt-BR)", "Senha 41");
        File.Delete(Chamada);

        // The user clears the chosen voice and clicks.
        pagina = Chamar(null, "Senha 42", pagina);

        // On failure the response body begins with the exception message instead of the page.
        Assert.StartsWith("Cannot set voice", pagina);
        Assert.False(File.Exists(Chamada));
    }

    [Fact]
    public void Speech_GeraWavEMp3_ESemTextoApagaOsDois()
    {
        string wav = Path.Combine(Pasta, @"\Smart\Temp\mensagem.wav"), mp3 = Path.Combine(Pasta, @"\Smart\Temp\mensagem.mp3");
        WebClient cliente = new WebClient();

        cliente.DownloadString(Site + "Speech.aspx?texto=" + Uri.EscapeDataString("Paciente Maria, consultório 2") + "&fileName=mensagem");

        Assert.Equal("RIFF", Encoding.ASCII.GetString(File.ReadAllBytes(wav), 0, 4));
        byte[] quadro = File.ReadAllBytes(mp3);
        // An MP3 frame sync is eleven set bits: 0xFF, then the top three bits of the next byte.
        Assert.True(quadro[0] == 0xFF && (quadro[1] & 0xE0) == 0xE0, "o MP3 começa por um quadro");

        // With no texto parameter, the page is expected to delete both files.
        cliente.DownloadString(Site + "Speech.aspx?fileName=mensagem");

        Assert.False(File.Exists(wav));
        Assert.False(File.Exists(mp3));
    }

    /// <summary>
    /// Posts the Default page (given, or else freshly loaded) back as the browser does: the voice chosen in the list,
    /// the message and the button.
    /// </summary>
    private static string Chamar(string voz, string mensagem, string pagina = null)
    {
        WebClient cliente = new WebClient { Encoding = Encoding.UTF8 };
        pagina = pagina ?? cliente.DownloadString(Site + "Default.aspx");
        NameValueCollection campos = new NameValueCollection { { "txtMensagem", mensagem }, { "btnChamar", "Chamar" } };
        // Copies the hidden fields whose names are two underscores followed by capitals, matched
        // in name, id, value order.
        foreach (Match oculto in Regex.Matches(pagina, "name=\"(__[A-Z]+)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
            campos.Add(oculto.Groups[1].Value, oculto.Groups[2].Value);
        // A null voice leaves the field out, as a browser does when the list has nothing selected.
        if (voz != null) campos.Add("boxVozes", voz);
        return Encoding.UTF8.GetString(cliente.UploadValues(Site + "Default.aspx", campos));
    }
}
