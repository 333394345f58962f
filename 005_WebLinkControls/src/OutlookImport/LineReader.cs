namespace WebLinkControls.OutlookImport
{
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Provides access to a sequence of lines.
    /// <remarks>
    /// <para>
    /// Pop() retrieves the next line.
    /// </para><para>
    /// Peek() accesses the next line without consuming it. Repeated calls to Peek() will
    /// return the same value until it is Popped.
    /// </para><para>
    /// Position indicates the number of lines which have been Popped.
    /// </para><para>
    /// ReadAll() yields the remaining lines. This should be used only at the end of using the LineReader.
    /// </para>
    /// </remarks>
    /// </summary>
    internal class LineReader
    {
        private IEnumerator<string> enumerator;

        /// <summary>
        /// Primes the enumerator so Peek works at once; with no lines Peek and Pop return null.
        /// </summary>
        public LineReader(IEnumerable<string> lines)
        {
            this.enumerator = lines.GetEnumerator();
            this.enumerator.MoveNext();
            this.Position = 0;
        }

        /// <summary>
        /// Retrieves the next line, and removes it from the stream.
        /// </summary>
        public string Pop()
        {
            var result = this.enumerator.Current;
            // At the end, Current stays null, so further Pops return null while Position still
            // rises.
            this.enumerator.MoveNext();
            ++this.Position;
            return result;
        }

        /// <summary>
        /// Retrieves the next line, and leaves it in the stream. Repeated Peeks return the same result.
        /// </summary>
        public string Peek()
        {
            return this.enumerator.Current;
        }

        /// <summary>
        /// Provides the number of lines which have been Popped.
        /// </summary>
        public int Position { get; private set; }

        /// <summary>
        /// Yields the current line even when the input is exhausted, so an empty reader gives a
        /// single null line.
        /// </summary>
        public IEnumerable<string> ReadAll()
        {
            yield return this.enumerator.Current;
            while (this.enumerator.MoveNext())
            {
                // Position counts each line moved past, like Pop, but the first yielded line is
                // not counted.
                ++this.Position;
                yield return this.enumerator.Current;
            }
        }
    }
}
