Imports System.Runtime.CompilerServices

''' <summary>
''' Helpers for PCS package records.
''' </summary>
Public Module PcsPackageExtensions

    ''' <summary>
    ''' The package's description, or its code when it has no description.
    ''' </summary>
    <Extension>
    Public Function DisplayName(pcsPackage As DbPcsPackage) As String
        Return If(String.IsNullOrWhiteSpace(pcsPackage.fldPackageDescription), pcsPackage.fldPackageCode, pcsPackage.fldPackageDescription)
    End Function

End Module
