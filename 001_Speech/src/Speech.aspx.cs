/*
 * Turns a "texto" request value into speech, saved as a WAV file and then an MP3 on the server.
 * Page_Load reads "texto" and "fileName", strips characters not allowed in file names, and builds
 * both paths under \Smart\Temp. It deletes any earlier copies, then calls Speak only when text is
 * present. Speak runs DoSpeech on a second thread and polls until that thread ends, so the request
 * finishes only after both files are written. DoSpeech synthesizes the WAV with one fixed voice,
 * then hands it to WavToMP3, which runs the external encoder.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.IO;
using System.Linq;
using System.Speech.Synthesis;
using System.Speech.AudioFormat;
using System.Speech;
using System.Threading;
using System.Diagnostics;

namespace Speech
{
    public partial class Speech : System.Web.UI.Page
    {
        private string AUDIO_WAV = string.Empty;
        private string AUDIO_MP3 = string.Empty;
        private string texto;

        #region converte wav em mp3
        public void WavToMP3(string sFileName_wav, string sFileName_mp3)
        {
            try
            {
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.UseShellExecute = false;
                startInfo.CreateNoWindow = true;
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.FileName = "\"\\Smart\\lame.exe\"";
                // Encodes at 128 kbps and 44.1 kHz in joint stereo mode; both paths are quoted so
                // that spaces in them survive.
                startInfo.Arguments = "-b 128 --resample 44.1 -m j \"" + sFileName_wav + "\" \"" + sFileName_mp3 + "\"";
                System.Diagnostics.Process process = System.Diagnostics.Process.Start(startInfo);
                using (process)
                {
                    // Blocks until the encoder exits, so the MP3 is complete before DoSpeech
                    // returns.
                    process.WaitForExit();
                    process.Close();
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }
        #endregion

        #region fala síntese de voz gerando .wav
        protected void Page_Load(object sender, EventArgs e)
        {
            texto = System.Web.HttpContext.Current.Request["texto"];
            string nomeArquivo = System.Web.HttpContext.Current.Request["fileName"] ?? string.Empty;
            // Each invalid character is removed, so "a/b" becomes "ab" and cannot point into
            // another folder.
            foreach (char invalido in Path.GetInvalidFileNameChars())
                nomeArquivo = nomeArquivo.Replace(invalido.ToString(), string.Empty);
            AUDIO_WAV = "\\Smart\\Temp\\" + nomeArquivo + ".wav";
            AUDIO_MP3 = "\\Smart\\Temp\\" + nomeArquivo + ".mp3";

            // Old files are removed first, so a failed synthesis cannot leave earlier audio under
            // the same name.
            if (File.Exists(AUDIO_WAV))
            {
                File.Delete(AUDIO_WAV);
            }
            if (File.Exists(AUDIO_MP3))
            {
                File.Delete(AUDIO_MP3);
            }

            if (!string.IsNullOrEmpty(texto))
            {
                Speak(texto);
            }
        }
        void speaker_SpeakCompleted(object sender, SpeakCompletedEventArgs e)
        {
            Response.End();
        }
        public void Speak(string word)
        {
            Thread tSpeak = new Thread(DoSpeech);
            tSpeak.Start(word);
            while (tSpeak.IsAlive) Thread.Sleep(1000);
        }
        private void DoSpeech(object Text)
        {
            if (Text == null) return;
            string texto = Text as string;
            if (texto == null) return;
            try
            {
                SpeechSynthesizer synth = new SpeechSynthesizer();
                // 44,100 Hz, 16-bit mono PCM, the same rate the encoder resamples to.
                SpeechAudioFormatInfo formatoAudio = new SpeechAudioFormatInfo(44100, System.Speech.AudioFormat.AudioBitsPerSample.Sixteen, System.Speech.AudioFormat.AudioChannel.Mono);
                try
                {
                    synth.SelectVoice("Microsoft Server Speech Text to Speech Voice (pt-BR, Heloisa)");
                    synth.SetOutputToWaveFile(AUDIO_WAV, formatoAudio);
                    synth.Speak(texto);
                    synth.Dispose();
                }
                finally
                {
                    if (synth != null)
                        synth.Dispose();
                }

                #region lame para converter wav em mp3
                // Runs after the synthesizer is disposed, which releases the WAV file before the
                // encoder reads it.
                WavToMP3(AUDIO_WAV, AUDIO_MP3);
                #endregion
            }
            catch (Exception ex)
            {
                // Any failure in synthesis or conversion is written into the response text rather
                // than thrown.
                Response.Write(ex.Message);
            }
        }
        #endregion
    }
}
