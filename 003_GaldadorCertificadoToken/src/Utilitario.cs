using System.IO;
using System.IO.Compression;
using System.Text;
namespace Galdador.Utilitario
{
  public class Utilitario
  {
    /// <summary>
    /// Compacta com GZIP os bytes UTF-8 do texto.
    /// </summary>
    public static byte[] comprimeMsg(string texto)
    {
      MemoryStream ms = new MemoryStream();
      using (GZipStream gz = new GZipStream(ms, CompressionMode.Compress))
      {
        byte[] dados = Encoding.UTF8.GetBytes(texto);
        gz.Write(dados, 0, dados.Length);
      }
      return ms.ToArray();
    }

    /// <summary>
    /// Descompacta o GZIP e devolve o texto UTF-8.
    /// </summary>
    public static string descomprimeMsg(byte[] dados)
    {
      using (GZipStream gz = new GZipStream(new MemoryStream(dados), CompressionMode.Decompress))
      using (StreamReader reader = new StreamReader(gz, Encoding.UTF8))
        return reader.ReadToEnd();
    }
  }
}
