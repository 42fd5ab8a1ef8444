using System.Speech;
using System.Threading;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Speech
{
    public partial class Default : System.Web.UI.Page
    {
        // Instancia da lista - Vozes
        List<string> lstVozes = null;

        private string MENSAGEM_AUDIO = @"C:\TEMP\chamada.wav";
        private string voz = string.Empty;
        // Only one request at a time writes MENSAGEM_AUDIO.
        private static readonly object trava = new object();
       /// <summary>
       /// Runs on the first request only, as a postback keeps the list and its selection in view
       /// state, and polls once per second until the voice thread ends so lstVozes is filled before it is bound.
       /// </summary>
       protected void Page_Load(object sender, EventArgs e)
        {
            if (IsPostBack) return;
            //Obtem as vozes em thread
            Thread tGetVozes = new Thread(GetVoices);
            //inicia a thread
            tGetVozes.Start();
            while (tGetVozes.IsAlive) Thread.Sleep(1000);
            //define o databind em boxVozes
            boxVozes.DataSource = lstVozes;
            boxVozes.DataBind();
        }

        /// <summary>
        /// Obter todas as vozes instaladas na maquina
        /// </summary>
        public void GetVoices()
        {
            System.Speech.Synthesis.SpeechSynthesizer synth = new System.Speech.Synthesis.SpeechSynthesizer();
            List<System.Speech.Synthesis.InstalledVoice> vozes = synth.GetInstalledVoices().ToList(); //Trazer todas as vozes instaladas na maquina do servidor
            synth.Dispose();
            lstVozes = new List<string>();
            foreach (System.Speech.Synthesis.InstalledVoice vozInstalada in vozes)
            {
                //Adiciona os nomes na lista
                lstVozes.Add(vozInstalada.VoiceInfo.Name + " (" + vozInstalada.VoiceInfo.Culture.Name + ")");
            }
        }

        protected void btnChamar_Click(object sender, EventArgs e)
        {
            //Chama a mensagem com a voz selecionada
            boxVozes_SelectedIndexChanged(sender, e);
            Speak(txtMensagem.Text);
        }

        /// <summary>
        /// Falar mensagem no servidor
        /// </summary>
        /// <param name="word">Mensagem informada</param>
        public void Speak(string word)
        {
            // The caller blocks until the thread ends, so the WAV file is complete when Speak
            // returns.
            lock (trava)
            {
                Thread tSpeak = new Thread(DoSpeech);
                tSpeak.Start(word);
                while (tSpeak.IsAlive) Thread.Sleep(1000); // Le a mensagem ate o final, sem interrupção
            }
        }

        /// <summary>
        /// Leitura de mensagem em Thread
        /// </summary>
        /// <param name="Text">Mensagem</param>
        private void DoSpeech(object Text)
        {
            if (Text == null) return;
            string texto = Text as string;
            if (texto == null) return;
            try
            {
                System.Speech.Synthesis.SpeechSynthesizer synth = new System.Speech.Synthesis.SpeechSynthesizer();
                // 44100 Hz, 16-bit, mono gives 88200 bytes of WAV data per second of speech.
                System.Speech.AudioFormat.SpeechAudioFormatInfo formatoAudio = new System.Speech.AudioFormat.SpeechAudioFormatInfo(44100, System.Speech.AudioFormat.AudioBitsPerSample.Sixteen, System.Speech.AudioFormat.AudioChannel.Mono);
                try
                {
                    // voz is a per-request field, set from the list's selection by the click.
                    synth.SelectVoice(voz); //Escolher a voz, lançada pelo usuario
                    synth.SetOutputToWaveFile(MENSAGEM_AUDIO, formatoAudio);
                    synth.Speak(texto);
                    synth.Dispose();
                }
                finally
                {
                    if (synth != null)
                        synth.Dispose();
                }
            }
            catch (Exception ex)
            {
                // Synthesis errors are written into the page output instead of being rethrown.
                Response.Write(ex.Message);
            }
        }

        protected void boxVozes_SelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedValue has the form "Name (Culture)", so the text before '(' is "Name " with
            // a trailing space. For example, "Voice A (en-US)" becomes "Voice A ".
            voz = boxVozes.SelectedValue.Split('(')[0]; //pegar o nome da voz
            // This drops that trailing space so the name matches what SelectVoice expects, e.g.
            // "Voice A". With no selection voz stays empty.
            if (voz.Length > 0) voz = voz.Substring(0, voz.Length-1); //remover o ultimo caracter
        }
    }
}
