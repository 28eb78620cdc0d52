namespace CALNORA.RS.Calravel.Framework.Utilities
{
    // ================================================================
    /// <summary>
    /// Triple of objects.
    /// </summary>
    public class Triple<T1, T2, T3>
    {
        // ===========================================================
        /// <summary>
        /// Triple of objects.
        /// </summary>
        public Triple()
        {
            First = default(T1);
            Second = default(T2);
            Third = default(T3);
        }// Triple
        // ===========================================================
        /// <summary>
        /// Triple of objects.
        /// </summary>
        public Triple(T1 objFirst, T2 objSecond, T3 objThird)
        {
            First = objFirst;
            Second = objSecond;
            Third = objThird;
        }// Triple
        // ===========================================================
        /// <summary>
        /// Gets or sets the first.
        /// </summary>
        /// <value>The first.</value>
        public T1 First { get; set; }
        // ===========================================================
        /// <summary>
        /// Gets or sets the second.
        /// </summary>
        /// <value>The second.</value>
        public T2 Second { get; set; }
        // ===========================================================
        /// <summary>
        /// Gets or sets the third.
        /// </summary>
        /// <value>The third.</value>
        public T3 Third { get; set; }

    }// Triple
    // ================================================================
}
