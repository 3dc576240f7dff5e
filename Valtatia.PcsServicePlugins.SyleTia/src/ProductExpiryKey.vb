' Immutable value made of a product code, a fresh flag and a package code, built either from a
' DbPcsProductExpiry record or from raw strings. Equals and GetHashCode are not overridden, so
' equality and hashing use the default field-by-field ValueType behaviour.
Option Strict On
Option Explicit On

Public Structure ProductExpiryKey

#Region "Fields"

#Region "Initial Values"

    Private _ProductCode As System.String
    Private _Fresh As System.Boolean
    Private _PackageCode As System.String

#End Region


#End Region

#Region "Properties"

#Region "Initial Values"

    Public ReadOnly Property ProductCode() As System.String
        Get
            Return _ProductCode
        End Get
    End Property

    Public ReadOnly Property Fresh() As System.Boolean
        Get
            Return _Fresh
        End Get
    End Property

    Public ReadOnly Property PackageCode() As System.String
        Get
            Return _PackageCode
        End Get
    End Property

#End Region


#End Region

#Region "Constructors"

    Public Sub New(ByVal peExpiry As DbPcsProductExpiry)

        _ProductCode = peExpiry.fldProductCode
        _Fresh = peExpiry.fldProductFresh
        _PackageCode = peExpiry.fldPackageCode

    End Sub

    Public Sub New(ByVal strProductCode As System.String, ByVal blnFresh As String, ByVal strPackageCode As System.String)

        _ProductCode = strProductCode
        ' CBool accepts "True" or "False" in any case, or numeric text where any non-zero value is
        ' True. Any other text throws InvalidCastException.
        _Fresh = CBool(blnFresh)
        _PackageCode = strPackageCode

    End Sub

#End Region


End Structure
