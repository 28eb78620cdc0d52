namespace CALNORA.RS.Calravel.Framework.Utilities
{
    // ================================================================
    /// <summary>
    /// Pair of variable types.
    /// </summary>
    public class IntPair : Pair<int, int>
    {
        // ===========================================================
        /// <summary>
        /// Pair class. This provided for two values that you
        /// want to store but don't want to create a distinct
        /// class for.
        /// </summary>
        /// <param name="nFirst">Variable one.</param>
        /// <param name="nSecond">Variable two.</param>
        public IntPair(int nFirst, int nSecond)
            : base(nFirst, nSecond)
        { }

    }// IntPair
    // ================================================================
}
