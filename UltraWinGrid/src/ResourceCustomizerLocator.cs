using Infragistics.Shared;

#region ResourceCustomizerLocator Class
/// <summary>
/// Holds the one customizer instance the whole project shares, so customizations made through it
/// are seen by every caller.
/// </summary>
internal class ResourceCustomizerLocator
{
    ///<summary>
    /// Instance of <see cref="ResourceCustomizer"/> custom class. Used by the entire project for <see cref="ResourceCustomizer"/> class instances.
    ///</summary>
    internal static readonly ResourceCustomizer Customizer = new ResourceCustomizer();
}
#endregion //ResourceCustomizerLocator Class
