namespace JalsaNix.Networking
{
    public class SaveFlightLogRequest
    {
        /// <summary>
        /// Ottiene o imposta la mail cha ha generato la licenza
        /// </summary>
        public string LicenseMail { get; set; }

        /// <summary>
        /// Ottiene l'id del contest
        /// </summary>
        public int ContestID { get; set; }

        /// <summary>
        /// Ottiene o imposta l'id del flight simulator
        /// </summary>
        public int IDFlightSimulator { get; set; }

        /// <summary>
        /// Ottiene o imposta il flight simulator
        /// </summary>
        public string FlightSimulatorName { get; set; }

        /// <summary>
        /// Ottiene o imposta la regola di volo
        /// </summary>
        public string FlightRule { get; set; }

        /// <summary>
        /// Ottiene o imposta la categoria
        /// </summary>
        public string Category { get; set; }

        /// <summary>
        /// Ottiene o imposta il waypoint di partenza
        /// </summary>
        public FlightWaypoint StartWaypoint { get; set; }

        /// <summary>
        /// Ottiene o imposta il waypoint di arrivo
        /// </summary>
        public FlightWaypoint EndWaypoint { get; set; }

        /// <summary>
        /// Ottiene o imposta il volo
        /// </summary>
        public string FlightNumber { get; set; }

        /// <summary>
        /// Ottiene o imposta il nome del file se fornito
        /// </summary>
        public string Filename { get; set; }

        /// <summary>
        /// Ottiene o imposta il tipo di simulatore utilizzato
        /// </summary>
        public string SimEngine { get; set; }

        /// <summary>
        /// Ottiene o imposta i dati binari da inviare
        /// </summary>
        public byte[] BinaryData { get; set; }

        /// <summary>
        /// Ottiene o imposta il numero di secondi con cui viene effettuato il refresh della posizione dell'aeromobile
        /// </summary>
        public double TimerAircraftPosition { get; set; }

        /// <summary>
        /// Ottiene o imposta True per la rimozione automatica dalla coda
        /// </summary>
        public bool AutoDequeue { get; set; }
    }
}
