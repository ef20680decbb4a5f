/*
 * A progress report made of a percentage and optional text. The constructors chain so each one
 * sets one more field, leaving PercentageDone 0 and Text null when they are omitted.
 */
namespace GarmeVik.Models
{
    public class ExtractionProgress
    {
        public ExtractionProgress()
        {
        }
        public ExtractionProgress(int percentageDone) : this()
        {
            PercentageDone = percentageDone;
        }
        public ExtractionProgress(int percentageDone, string text) : this(percentageDone) 
        {
            Text = text;
        }
        public string Text { get; set; }
        public int PercentageDone { get; set; }
    }
}
