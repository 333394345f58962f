namespace WebLinkControls
{
    using System;

    /// <summary>
    /// Values from SPAN on are shifted: SPAN is set to 5, so value 4 is unused and BR is 6, TEXTBOX
    /// 7 and so on.
    /// </summary>
    public enum SearchFormElementType
    {
        /// <summary>
        /// HTML Table element
        /// </summary>
        TABLE,

        /// <summary>
        /// HTML Tr element
        /// </summary>
        TR,

        /// <summary>
        /// HTML td element
        /// </summary>
        TD,

        /// <summary>
        /// HTML Label element
        /// </summary>
        LABEL,

        /// <summary>
        /// HTML Span element
        /// </summary>
        SPAN = 5,

        /// <summary>
        /// HTML Break element
        /// </summary>
        BR,

        /// <summary>
        /// HTML text box element
        /// </summary>
        TEXTBOX,

        /// <summary>
        /// HTML Submit element
        /// </summary>
        SUBMIT,

        /// <summary>
        /// Kind of like a DateTime picker.
        /// </summary>
        DATE,

        /// <summary>
        /// HTML Select element
        /// </summary>
        SELECT,

        /// <summary>
        /// HTML SelectOption element.
        /// </summary>
        OPTION,

        /// <summary>
        /// HTML reset element.
        /// </summary>
        RESET,

        /// <summary>
        /// HTML input list for sty_DOCTYPE.
        /// </summary>
        INPUTLIST,

        /// <summary>
        /// HTML input for standard search.
        /// </summary>
        INPUTTEXT,
    }
}
