''' <summary>
''' Base of every function item: the host lists it by name, group and description, shows its
''' settings, calls initAssembly once and then executeFunction on the open drawing.
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase
    MustOverride ReadOnly Property AcScriptItemName() As String
    MustOverride ReadOnly Property AcScriptItemDescription() As String
    MustOverride ReadOnly Property AcScriptItemGroupName() As String
    MustOverride ReadOnly Property AcScriptItemEnabled() As Boolean
    MustOverride Function initAssembly(ByVal Path As String) As Boolean
    MustOverride Function executeFunction(ByVal AcadDoc As Document) As Boolean

    Overridable ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            Return AcScriptItemName
        End Get
    End Property
    Overridable Function AcScriptItemDescriptionsLong() As String
        Return AcScriptItemDescription
    End Function
    Overridable ReadOnly Property DateFunctionIntroduction() As String = ""
    Overridable ReadOnly Property DateFunctionLastUpdate() As String = ""
    Overridable ReadOnly Property ModuleLimitedToCompanies As String = ""
    Overridable ReadOnly Property TORTERIORegAppName As String = ""
    Overridable ReadOnly Property TORTERIORegAppID As String = ""

    ''' <summary>Two upper-case letters of the current UI language, e.g. "DE".</summary>
    ReadOnly Property LanguageCodeShort() As String
        Get
            Return CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
        End Get
    End Property
    ''' <summary>Index of the per-language texts: 0 German, 1 any other language (English).</summary>
    ReadOnly Property LanguageCodeAsInt() As Integer
        Get
            Return If(LanguageCodeShort = "DE", 0, 1)
        End Get
    End Property

    Function IsActivated(ByVal asm As Reflection.Assembly) As Boolean
        Return TORTERIO.TORTERIOLicensing.IsModuleActivated(TORTERIORegAppName, TORTERIORegAppID, asm.GetName().Name)
    End Function
End Class
