/*
 * Wraps an enumerator and hides items the current predicate rejects, without buffering them, and
 * lets the predicate be swapped mid-stream.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace WebLinkDesigner.ColorScheme
{
    // Enumerator which can drop elements without storing the dropped elements.
    // Can be reset in the middle with the new behavior.
    class FilteredEnumerator<T> : IEnumerator<T>
    {
        private IEnumerator<T> m_enum;
        private Predicate<T> m_filter;

        public FilteredEnumerator(IEnumerator<T> _enum)
        {
            m_enum = _enum;
            ResetFilter();
        }

        public T Current
        {
            get { return m_enum.Current; }
        }

        object IEnumerator.Current
        {
            get { return Current; }
        }

        public bool MoveNext()
        {
            do
            {
                // Skips rejected items until one passes or the inner enumerator runs out.
                if (!m_enum.MoveNext()) return false;
            } while (!Accept(Current));
            return true;
        }

        /// <summary>
        /// Only the inner enumerator is reset, and the filter stays as set.
        /// </summary>
        public void Reset()
        {
            m_enum.Reset();
        }

        public void Dispose()
        {
        }
        private bool Accept(T t)
        {
            return m_filter(t);
        }
        static Predicate<T> PermitAll = t => true;

        /// <summary>
        /// The new predicate applies from the current item: if that item fails, the enumerator
        /// advances to the next one that passes, and otherwise it stays put.
        /// </summary>
        public void ResetFilter(Predicate<T> predicate)
        {
            m_filter = predicate;
            if (!Accept(Current))
                MoveNext();
        }

        public void ResetFilter()
        {
            m_filter = PermitAll;
        }
    }
}
