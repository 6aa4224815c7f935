/*
 * Holds a progress message with a step count. Increment adds one to Step and stops once Step
 * equals Steps.
 */
namespace belnetor.Disposition
{
    public class ModelExecutionProgressReport
    {
        public ModelExecutionProgressReport(string message, int steps, int step = 0)
        {
            this.Step = step;
            this.Message = message;
            this.Steps = steps;
        }

        public int Step;
        public int Steps;

        public void Increment()
        {
            if (this.Step == this.Steps) return;

            this.Step++;
        }

        public string Message { get; }
    }
}
