namespace AddFlow.Internals
{
    internal partial class HintAdorner
    {
        /// <summary>
        /// Text of the hint shown over an unlicensed control
        /// </summary>
        private string oh()
        {
            return Messages.Evaluation;
        }
    }
}
