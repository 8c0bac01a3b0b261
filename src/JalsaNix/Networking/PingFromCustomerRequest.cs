namespace JalsaNix.Networking
{
    public class PingFromCustomerRequest
    {
        /// <summary>
        /// Ottiene o imposta l'Email del pilota
        /// </summary>
        public string EMail { get; set; }

        /// <summary>
        /// Ottiene o imposta il numero di versione del software
        /// </summary>
        public string SoftwareVersion { get; set; }
    }
}
