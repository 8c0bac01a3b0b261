namespace JalsaNix.Networking
{
    public class ActivationLicenseResponse
    {
        /// <summary>
        /// Ottiene o imposta la descrizione in caso di errore
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Ottiene o imposta l'esito dell'operazione
        /// </summary>
        public bool Result { get; set; }
    }
}
