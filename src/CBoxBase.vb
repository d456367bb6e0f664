Imports System.Globalization
Imports System.Reflection

' The base of every CBox function.
<Serializable>
Public MustInherit Class CBoxBase
    ''' <summary>
    ''' Runs the function on the given drawing. CBoxCommands calls it right after initAssembly and
    ''' does not use the Boolean it returns.
    ''' </summary>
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
    ''' <summary>
    ''' This name and TORTERIORegAppID are what IsActivated sends to the licence server for the
    ''' deriving class.
    ''' </summary>
    Public MustOverride ReadOnly Property TORTERIORegAppName As String
    Public MustOverride ReadOnly Property TORTERIORegAppID As String
    ''' <summary>
    ''' CBoxCommands passes the folder of the executing assembly here, before executeFunction runs.
    ''' </summary>
    Public MustOverride Function initAssembly(Path As String) As Boolean

    ' The UI language, e.g. "de".
    Public ReadOnly Property LanguageCodeShort As String
        Get
            ' This follows the current UI culture, not the drawing. It has two letters only, so
            ' de-DE and de-AT both give de.
            Return CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        End Get
    End Property

    ' The UI language as its LCID.
    Public ReadOnly Property LanguageCodeAsInt As Integer
        Get
            ' The value carries sublanguage bits as well; CBoxConstants.CBoxGroupName_CADDIV masks
            ' such a value with &H3FF, which turns de-AT's 3079 into 7.
            Return CultureInfo.CurrentUICulture.LCID
        End Get
    End Property

    ' The licence check: asks TORTERIO's licence server.
    Public Function IsActivated(assembly As Assembly) As Boolean
        ' The assembly is identified only by its simple name, without version or path.
        Return TORTERIO.Licensing.LicenceServer.IsActivated(TORTERIORegAppName, TORTERIORegAppID, assembly.GetName.Name)
    End Function
End Class
