using System;

namespace JalsaNix.Networking
{
    public class FlightIdenDto
    {
        /// <summary>
        /// Ottiene o imposta l'id dell'entità
        /// </summary>
        public int ID { get; set; }

        /// <summary>
        /// Ottiene o imposta il nome del volo
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Ottiene o imposta il codice Squawk
        /// </summary>
        public string SquawkCode { get; set; }

        /// <summary>
        /// Ottiene o imposta la data di inizio disponibilità
        /// </summary>
        public DateTime? StartAvailabilityDate { get; set; }

        /// <summary>
        /// Ottiene o imposta la data di fine disponibilità
        /// </summary>
        public DateTime? EndAvailabilityDate { get; set; }

        /// <summary>
        /// Ottiene o imposta True se è privato
        /// </summary>
        public bool Private { get; set; }

        /// <summary>
        /// Ottiene o imposta il contenuto XML
        /// </summary>
        public string XmlContent { get; set; }

        /// <summary>
        /// Ottiene i secondi con cui viene tracciata la posizione in refresh
        /// </summary>
        public int SecondsPingTrace { get; set; }

        public override string ToString()
        {
            return Name;
        }
    }
}
