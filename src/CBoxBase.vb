Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The base of every CBox function: what the host lists and runs, the user's language and the
''' licence check.
''' </summary>
<Serializable>
Public MustInherit Class CBoxBase
    Public MustOverride Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
    Public MustOverride Function AcScriptItemDescriptionsLong() As String
    Public MustOverride ReadOnly Property AcScriptItemName As String
    Public MustOverride ReadOnly Property AcScriptItemDescription As String
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String
    Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
    Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
    Public MustOverride ReadOnly Property ModuleLimitedToCompanies As String
    Public MustOverride ReadOnly Property DateFunctionIntroduction As String
    Public MustOverride ReadOnly Property DateFunctionLastUpdate As String
    Public MustOverride ReadOnly Property TORTERIORegAppName As String
    Public MustOverride ReadOnly Property TORTERIORegAppID As String
    Public MustOverride Function initAssembly(Path As String) As Boolean

    ''' <summary>The user's UI language as its two-letter code, e.g. "de".</summary>
    Public ReadOnly Property LanguageCodeShort As String
        Get
            Return CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        End Get
    End Property

    ''' <summary>The user's UI language as its LCID, e.g. 1031 for German (Germany).</summary>
    Public ReadOnly Property LanguageCodeAsInt As Integer
        Get
            Return CultureInfo.CurrentUICulture.LCID
        End Get
    End Property

    ''' <summary>The licence check: True only when TORTERIO's licence server activates this module.</summary>
    Public Function IsActivated(assembly As Assembly) As Boolean
        Return TORTERIO.Licensing.LicenceServer.IsActivated(TORTERIORegAppName, TORTERIORegAppID, assembly.GetName.Name)
    End Function
End Class
