namespace JalsaNix.Networking
{
    public class SaveFlightLogResponse
    {
        /// <summary>
        /// Ottiene o imposta il nuovo ID
        /// </summary>
        public decimal NewID { get; set; }

        public bool Result { get; set; }

        /// <summary>
        /// Ottiene o imposta il messaggio da mostrare all'utente
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Ottiene o imposta l'eventuale errore
        /// </summary>
        public string Error { get; set; }
    }
}
