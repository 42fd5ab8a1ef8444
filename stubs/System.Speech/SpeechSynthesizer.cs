// Stand-in for Windows' speech engine (System.Speech), which Mono lacks: only the members that the
// Speech site uses. The voices come from vozes.txt beside this assembly; Debian's espeak-ng speaks
// (text on stdin, WAV on stdout) and the WAV file is written here in the format that was asked for.
using System;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Speech.AudioFormat;

namespace System.Speech.AudioFormat
{
    public enum AudioBitsPerSample { Eight = 8, Sixteen = 16 }

    public enum AudioChannel { Mono = 1, Stereo = 2 }

    public class SpeechAudioFormatInfo
    {
        public SpeechAudioFormatInfo(int samplesPerSecond, AudioBitsPerSample bitsPerSample, AudioChannel channel)
        {
            SamplesPerSecond = samplesPerSecond;
            BitsPerSample = (int)bitsPerSample;
            ChannelCount = (int)channel;
        }

        public int SamplesPerSecond { get; }
        public int BitsPerSample { get; }
        public int ChannelCount { get; }
    }
}

namespace System.Speech.Synthesis
{
    public class VoiceInfo
    {
        internal VoiceInfo(string name, CultureInfo culture, string espeakVoice)
        {
            Name = name;
            Culture = culture;
            EspeakVoice = espeakVoice;
        }

        public string Name { get; }
        public CultureInfo Culture { get; }
        internal string EspeakVoice { get; }
    }

    public class InstalledVoice
    {
        internal InstalledVoice(VoiceInfo voiceInfo) { VoiceInfo = voiceInfo; }

        public VoiceInfo VoiceInfo { get; }
    }

    /// <summary>
    /// Derives straight from EventArgs in this stub and carries no members, unlike the real class,
    /// which carries cancellation, error and prompt data.
    /// </summary>
    public class SpeakCompletedEventArgs : EventArgs
    {
    }

    public sealed class SpeechSynthesizer : IDisposable
    {
        private VoiceInfo voice;
        private string outputPath;
        private SpeechAudioFormatInfo outputFormat;

        /// <summary>
        /// This stub lists voices from the vozes.txt file beside the assembly instead of the voices
        /// installed on the system, skipping blank lines and lines that start with #.
        /// </summary>
        public ReadOnlyCollection<InstalledVoice> GetInstalledVoices()
        {
            string folder = Path.GetDirectoryName(new Uri(typeof(SpeechSynthesizer).Assembly.CodeBase).LocalPath);
            return File.ReadAllLines(Path.Combine(folder, "vozes.txt"), Encoding.UTF8)
                .Where(line => line.Trim().Length > 0 && !line.StartsWith("#"))
                .Select(line => line.Split('|'))
                .Select(part => new InstalledVoice(new VoiceInfo(part[0], new CultureInfo(part[1]), part[2])))
                .ToList().AsReadOnly();
        }

        public void SelectVoice(string name)
        {
            InstalledVoice found = GetInstalledVoices().FirstOrDefault(v => v.VoiceInfo.Name == name);
            if (found == null)
                throw new ArgumentException("Cannot set voice: no installed voice is named '" + name + "'.", "name");
            voice = found.VoiceInfo;
        }

        public void SetOutputToWaveFile(string path, SpeechAudioFormatInfo formatInfo)
        {
            outputPath = path;
            outputFormat = formatInfo;
        }

        public void Speak(string textToSpeak)
        {
            if (voice == null) voice = GetInstalledVoices()[0].VoiceInfo;
            byte[] wav = RunEspeak(textToSpeak, voice.EspeakVoice);
            WriteWave(outputPath, outputFormat, ReadSamples(wav, out int rate), rate);
        }

        /// <summary>
        /// Empty in this stub. The real Dispose releases the synthesizer's resources.
        /// </summary>
        public void Dispose()
        {
        }

        private static byte[] RunEspeak(string text, string espeakVoice)
        {
            ProcessStartInfo info = new ProcessStartInfo("espeak-ng", "--stdout --stdin -v " + espeakVoice)
            {
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            using (Process process = Process.Start(info))
            {
                MemoryStream output = new MemoryStream();
                Task copy = process.StandardOutput.BaseStream.CopyToAsync(output);
                byte[] input = new UTF8Encoding(false).GetBytes(text);
                process.StandardInput.BaseStream.Write(input, 0, input.Length);
                process.StandardInput.Close();
                copy.Wait();
                process.WaitForExit();
                if (process.ExitCode != 0)
                    throw new InvalidOperationException("espeak-ng failed with exit code " + process.ExitCode + ".");
                return output.ToArray();
            }
        }

        // Reads espeak-ng's 16-bit mono WAV into samples from -1 to 1. The data chunk runs to the end of
        // the stream, since a WAV written to a pipe does not know its length.
        private static float[] ReadSamples(byte[] wav, out int rate)
        {
            rate = BitConverter.ToInt32(wav, 24);
            int pos = 12;
            while (Encoding.ASCII.GetString(wav, pos, 4) != "data")
                pos += 8 + BitConverter.ToInt32(wav, pos + 4);
            pos += 8;
            float[] samples = new float[(wav.Length - pos) / 2];
            for (int i = 0; i < samples.Length; i++)
                samples[i] = BitConverter.ToInt16(wav, pos + 2 * i) / 32768f;
            return samples;
        }

        // Writes a RIFF WAV of the asked format, converting the sample rate by linear interpolation.
        private static void WriteWave(string path, SpeechAudioFormatInfo format, float[] samples, int rate)
        {
            int frames = (int)((long)samples.Length * format.SamplesPerSecond / rate);
            int bytesPerSample = format.BitsPerSample / 8;
            int blockAlign = bytesPerSample * format.ChannelCount;
            using (BinaryWriter w = new BinaryWriter(File.Create(path)))
            {
                w.Write(Encoding.ASCII.GetBytes("RIFF"));
                w.Write(36 + frames * blockAlign);
                w.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
                w.Write(16);
                w.Write((short)1);
                w.Write((short)format.ChannelCount);
                w.Write(format.SamplesPerSecond);
                w.Write(format.SamplesPerSecond * blockAlign);
                w.Write((short)blockAlign);
                w.Write((short)format.BitsPerSample);
                w.Write(Encoding.ASCII.GetBytes("data"));
                w.Write(frames * blockAlign);
                for (int i = 0; i < frames; i++)
                {
                    double at = (double)i * rate / format.SamplesPerSecond;
                    int j = Math.Min((int)at, samples.Length - 1);
                    int k = Math.Min(j + 1, samples.Length - 1);
                    double value = samples[j] + (samples[k] - samples[j]) * (at - j);
                    for (int c = 0; c < format.ChannelCount; c++)
                    {
                        if (bytesPerSample == 2) w.Write((short)Math.Round(value * 32767));
                        else w.Write((byte)Math.Round(value * 127 + 128));
                    }
                }
            }
        }
    }
}
