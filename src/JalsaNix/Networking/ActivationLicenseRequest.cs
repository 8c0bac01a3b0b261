namespace JalsaNix.Networking
{
    public class ActivationLicenseRequest
    {
        /// <summary>
        /// Ottiene o imposta l'ID della Virtual Airline
        /// </summary>
        public int IDVirtualAirline { get; set; }

        /// <summary>
        /// Ottiene o imposta l'Email del pilota
        /// </summary>
        public string EMail { get; set; }

        /// <summary>
        /// Ottiene o imposta il nome del cliente
        /// </summary>
        public string CustomerName { get; set; }

        /// <summary>
        /// Ottiene o imposta il tipo di licenza acquistata
        /// </summary>
        public int? LicensePurchased { get; set; }

        /// <summary>
        /// Ottiene o imposta il contenuto XML
        /// </summary>
        public string XmlContent { get; set; }

        /// <summary>
        /// Ottiene o imposta il numero della tessera
        /// </summary>
        public int? CardNumber { get; set; }

        /// <summary>
        /// Ottiene o imposta i ruoli
        /// </summary>
        public string Roles { get; set; }

        /// <summary>
        /// Ottiene o imposta il backdoor
        /// </summary>
        public string Backdoor { get; set; }

        /// <summary>
        /// Ottiene o imposta il paese del cliente
        /// </summary>
        public string Country { get; set; }

        /// <summary>
        /// Ottiene il client da cui proviene la richiesta di attivazione
        /// </summary>
        public string ClientType { get; set; }
    }
}
