using System;

namespace JalsaNix.Networking
{
    public class PingFromCustomerResponse
    {
        /// <summary>
        /// Ottiene o imposta il timestamp corrente del server
        /// </summary>
        public DateTime Timestamp { get; set; }

        /// <summary>
        /// Ottiene o imposta l'esito dell'operazione
        /// </summary>
        public bool Success { get; set; }

        /// <summary>
        /// Ottiene o imposta le informazioni addizionali
        /// </summary>
        public AdditionalInfos AdditionalInfo { get; set; }
    }
}
