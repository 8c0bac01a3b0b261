/*
 * Speaks text aloud in the configured language without waiting for speech to finish.
 */
using System;
using System.Globalization;
using System.Speech.Synthesis;

namespace JalsaNix.Styles.Helpers
{
    public static class SpeechHelper
    {
        public static void TellAsync(string text)
        {
            try
            {
                // An unknown culture name or any synthesis error is caught below and ignored, so
                // failures stay silent.
                var promptBuild = new PromptBuilder(new CultureInfo(LoggerConfiguration.GetConfiguration().Language));
                promptBuild.AppendText(text);

                var speechSyn = new SpeechSynthesizer();
                speechSyn.SpeakAsync(promptBuild);
            }
            catch (Exception)
            {
            }
        }
    }
}
