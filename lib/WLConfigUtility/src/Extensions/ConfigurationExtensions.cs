namespace WLConfigUtility.Extensions
{
    /// <summary>
    /// The namespace of the library's extension methods. A part imports it
    /// (005 AnnotationsInfoHandler) but calls none, so the class has no members.
    /// </summary>
    public static class ConfigurationExtensions
    {
    }
}
