namespace WLConfigUtility
{
    // Search-form vocabulary shared by the designer (which writes it into the designer XML), the
    // compiler and the custom-search page.
    // The designer writes BindType, InputType and ListAppearanceType with Enum.ToString, so every
    // name of these has its own value (which name ToString gives for a shared value is not fixed);
    // the custom-search service's names for the same meaning (BasicSearchType, CommonField;
    // DropdownList, Buttons) are values of their own.

    /// <summary>What a search-form input is bound to.</summary>
    public enum BindType
    {
        Field = 0,
        Basic = 1,
        Common = 2,
        Custom = 3,
        BasicSearchDropdownList = 4,
        ObnevioExpression = 5,
        QuickSearch = 6,
        BasicSearchType = 7,
        CommonField = 8
    }

    /// <summary>The kind of input a search-form element shows.</summary>
    public enum InputType
    {
        Text = 0,
        List = 1,
        Checkbox = 2,
        Date = 3,
        DateRange = 4,
        Time = 5,
        TimeRange = 6,
        Textbox = 7,
        CheckBoxList = 8
    }

    /// <summary>How a list input is shown.</summary>
    public enum ListAppearanceType
    {
        DropDownList = 0,
        Button = 1,
        DropdownList = 2,
        Buttons = 3
    }

    public enum Alignment
    {
        Left = 0,
        Center = 1,
        Right = 2
    }

    /// <summary>The kind of a constraint node of a search form.</summary>
    public enum ConstraintType
    {
        And = 0,
        Or = 1,
        Bound = 2,
        Custom = 3
    }

    public enum ConstraintJoinType
    {
        And = 0,
        Or = 1
    }

    /// <summary>Field kinds the designer tells apart (numbered as the repository's FieldType).</summary>
    public enum SearchFormField
    {
        LIST = (int)Obnevio.RepositoryAccess.FieldType.List
    }

    /// <summary>The search a compiled constraint builds.</summary>
    public enum ConstraintSearchType
    {
        Field = 0,
        Basic = 1,
        CommonSearch = 2,
        Custom = 3
    }

    public enum ConstraintOperator
    {
        EqualTo = 0,
        NotEqualTo = 1,
        LessThan = 2,
        LessThanEqualTo = 3,
        GreaterThan = 4,
        GreaterThanEqualTo = 5
    }

    /// <summary>When a compiled constraint applies, judged on its condition input.</summary>
    public enum ConditionType
    {
        Empty = 0,
        NotEmpty = 1,
        Selected = 2,
        NotSelected = 3
    }

    /// <summary>
    /// The basic searches a form input or constraint names. The designer's names are numbered 1 to
    /// 20 (its strings BasicSearchType_&lt;name&gt;); the custom-search query builder's names for
    /// the same searches are equal values (AnyText is its Basic search of text, names, fields and
    /// annotations, Text its UDGroupName search of the text alone).
    /// </summary>
    public enum BasicSearchType
    {
        Annotations = 1,
        AnnText = 1,
        AnyField = 2,
        Basic = 3,
        AnyText = 3,
        CheckedOutUser = 4,
        CheckOutOwner = 4,
        Comments = 5,
        Created = 6,
        CreateDate = 6,
        Creator = 7,
        EntryType = 8,
        Extension = 9,
        FileSize = 10,
        HasPages = 10,
        LookIn = 11,
        InFolder = 11,
        Modified = 12,
        ModifyDate = 12,
        Name = 13,
        Owner = 14,
        Relationship = 15,
        Relationships = 15,
        Stamps = 16,
        StampName = 16,
        Tags = 17,
        Template = 18,
        UDGroupName = 19,
        Text = 19,
        Volume = 20,
        CommonSearch = 21
    }
}
