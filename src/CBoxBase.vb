''' <summary>
''' Base of every script module. The CBox core lists, configures and runs the modules through it:
''' names, group and descriptions for its function tree, initAssembly when it loads a module and
''' executeFunction to run it on a drawing.
''' </summary>
<Serializable>
Public MustInherit Class CBoxBase

    ''' <summary>Answer of the last activation check (IsActivated).</summary>
    Protected pIsActivated As Boolean = False

    Private pUserDef_FunctionTreeIconImageSmall As Drawing.Image = Nothing
    Private pUserDef_FunctionTreeIconImageLarge As Drawing.Image = Nothing

    Public MustOverride ReadOnly Property AcScriptItemName As String
    Public MustOverride ReadOnly Property AcScriptItemDescription As String
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String
    Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
    Public MustOverride ReadOnly Property DateFunctionLastUpdate As String
    Public MustOverride ReadOnly Property TORTERIORegAppName As String
    Public MustOverride ReadOnly Property TORTERIORegAppID As String
    Public MustOverride Function AcScriptItemDescriptionsLong() As String
    Public MustOverride Function initAssembly(Path As String) As Boolean
    Public MustOverride Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

    ''' <summary>Name shown in the function tree; the item name unless a module gives another.</summary>
    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return AcScriptItemName
        End Get
    End Property

    ''' <summary>Company name patterns the module is limited to; empty for none.</summary>
    Public Overridable ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>Date (yyyy-MM-dd) the function was introduced; empty when not given.</summary>
    Public Overridable ReadOnly Property DateFunctionIntroduction As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable Property UserDef_FunctionTreeIconImageSmall As Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageSmall
        End Get
        Set(value As Drawing.Image)
            pUserDef_FunctionTreeIconImageSmall = value
        End Set
    End Property

    Public Overridable Property UserDef_FunctionTreeIconImageLarge As Drawing.Image
        Get
            Return pUserDef_FunctionTreeIconImageLarge
        End Get
        Set(value As Drawing.Image)
            pUserDef_FunctionTreeIconImageLarge = value
        End Set
    End Property

    ''' <summary>Two-letter code of the current UI language in upper case, e.g. "DE" or "EN".</summary>
    Public Shared ReadOnly Property LanguageCodeShort As String
        Get
            Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
        End Get
    End Property

    ''' <summary>Index into the CBoxConstants name tables: 1 for German, 0 for every other language.</summary>
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            Return If(LanguageCodeShort.StartsWith("DE"), 1, 0)
        End Get
    End Property

    ''' <summary>
    ''' Licence check: True only when the activation tool has activated this module
    ''' (TORTERIORegAppName/TORTERIORegAppID) for the given assembly. The answer is kept in pIsActivated.
    ''' </summary>
    Public Function IsActivated(ModuleAssembly As Reflection.Assembly) As Boolean
        pIsActivated = CBoxActivation.ActivationService.IsActivated(TORTERIORegAppName, TORTERIORegAppID, ModuleAssembly.GetName.Name)
        Return pIsActivated
    End Function

End Class
