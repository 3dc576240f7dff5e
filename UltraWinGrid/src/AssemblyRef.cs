/*
 * Holds compile-time string constants naming the Excel export assembly, its resources and its
 * design assembly, built by joining a shared prefix to fixed suffixes.
 */
using System;
internal class AssemblyRef
{
    public const string BaseResourceName = "Infragistics" + ".Win.UltraWinGrid.ExcelExport.strings";
    #region Fensarix

    #region Fensarix

    /// <summary>
    /// Both prefixes resolve to the same private value, so editing c_AssemblyPrefix renames runtime
    /// and design references together.
    /// </summary>
    internal const string AssemblyPrefix = c_AssemblyPrefix;
    internal const string DesignAssemblyPrefix = c_AssemblyPrefix;
    private const string c_AssemblyPrefix = "Infragistics" + "4";
    /// <summary>
    /// Fully qualified assembly name: comma-separated name, version, culture and public key token.
    /// </summary>
    public const string Design = c_AssemblyPrefix + ".Win.v20.2.Design" + ", " + "Version=20.2.20202.14" + ", " + "Culture=neutral" + ", " + "PublicKeyToken=7dd5c3163f2cd0cb";

    #endregion // Fensarix


    #region Constants

    /// <summary>
    /// Composes to "Fensarix.Win.UltraWinGrid.ExcelExport.v20.2".
    /// </summary>
    internal const string AssemblyName = AssemblyPrefix + ".Win.UltraWinGrid.ExcelExport" + ".v20.2";
    internal const string AssemblyProduct = AssemblyPrefix + ".Win.UltraWinGrid.ExcelExport";

    internal const string AssemblyDescriptionBase = "Infragistics UltraWinGrid Excel Export class library";

    internal const string Configuration = "Release";
    internal const string ProductTitleSuffix = "";

    #endregion // Constants

    #endregion // Fensarix
}
