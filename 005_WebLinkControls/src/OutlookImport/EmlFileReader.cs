/*
 * Exposes the lines of a stream as a string sequence for the mail parsers. Every enumerator reads
 * from the one shared StreamReader, so each line is consumed once and a second enumeration
 * continues where the first stopped.
 */
namespace WebLinkControls.OutlookImport
{
    using System.Collections;
    using System.Collections.Generic;
    using System.IO;

    internal sealed class EmlFileReader : IEnumerable<string>, System.IDisposable
    {
        private StreamReader reader;

        public EmlFileReader(Stream data)
        {
            // The reader is created with default settings, so disposing it also closes the given
            // stream.
            this.reader = new StreamReader(data);
        }
        public void Dispose()
        {
            this.reader.Dispose();
        }

        // Simulates IEnumerator<string>, so we don't have to implement Reset.
        private class MyEnumerator : IEnumerator<string>
        {
            private System.IO.StreamReader reader;

            public MyEnumerator(System.IO.StreamReader reader)
            {
                this.reader = reader;
            }

            public string Current { get; private set; }

            object IEnumerator.Current { get { return this.Current; } }

            /// <summary>
            /// Does nothing, so ending a foreach leaves the shared reader open; only
            /// EmlFileReader.Dispose closes it.
            /// </summary>
            public void Dispose()
            {
            }

            public bool MoveNext()
            {
                var line = this.reader.ReadLine();
                this.Current = line;
                // At end of stream Current becomes null and enumeration stops.
                return line != null;
            }

            public void Reset()
            {
                throw new System.NotSupportedException();
            }
        }

        public IEnumerator<string> GetEnumerator()
        {
            return new MyEnumerator(this.reader);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}
