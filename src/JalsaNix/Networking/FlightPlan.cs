namespace JalsaNix.Networking
{
    public class FlightPlan
    {
        /// <summary>
        /// Ottiene o imposta l'id del contesto
        /// </summary>
        public int ID { get; set; }

        /// <summary>
        /// Ottiene o imposta il nome del contesto
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Ottiene o imposta la descrizione del contesto
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Ottiene o imposta se è un contest
        /// </summary>
        public bool Contest { get; set; }

        /// <summary>
        /// Ottiene l'email dei giudici ufficiali
        /// </summary>
        public string OfficialJudgesMail { get; set; }

        /// <summary>
        /// Ottiene se il contesto è nascosto
        /// </summary>
        public bool Hidden { get; set; }
    }
}
