namespace Speech {
    
    
    public partial class Speech {
        
        /// <summary>
        /// Controle speech.
        /// </summary>
        /// <remarks>
        /// Campo gerado automaticamente.
        /// Para modificar, mova a declaração do campo do arquivo do designer para o arquivo code-behind.
        /// </remarks>
        protected global::System.Web.UI.HtmlControls.HtmlForm speech;
    }
}
