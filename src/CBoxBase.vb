''' <summary>
''' Base of every script object (drawing function) of the CBox palette. The host lists the modules by
''' their names and descriptions, shows their own properties in a property grid, and calls
''' initAssembly and then executeFunction on the active drawing. The base's own members are hidden
''' from the property grid.
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase

#Region "Script-Module-Base"

    ''' <summary>
    ''' Name of the module (its key in the palette).
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemName() As String

    ''' <summary>
    ''' Name shown in the palette. Defaults to AcScriptItemName.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            Return AcScriptItemName
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemDescription() As String

    ''' <summary>
    ''' Long description shown in the palette. Defaults to AcScriptItemDescription.
    ''' </summary>
    Public Overridable Function AcScriptItemDescriptionsLong() As String
        Return AcScriptItemDescription
    End Function

    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemGroupName() As String

    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property AcScriptItemEnabled() As Boolean

    ''' <summary>
    ''' Comma separated list of the companies the module is limited to (wildcards allowed).
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property ModuleLimitedToCompanies() As String

    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return ""
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Called by the host before executeFunction. False means the module cannot run.
    ''' </summary>
    Public MustOverride Function initAssembly(ByVal Path As String) As Boolean

    ''' <summary>
    ''' Runs the module's function on the given drawing. True when it succeeded.
    ''' </summary>
    Public MustOverride Function executeFunction(ByVal AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean

#End Region

#Region "Language"

    ''' <summary>
    ''' Two-letter code of the current UI culture, for example "en" or "de".
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Shared ReadOnly Property LanguageCodeShort() As String
        Get
            Return System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        End Get
    End Property

    ''' <summary>
    ''' Index into the constants' name arrays: 0 English, 1 German.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Shared ReadOnly Property LanguageCodeAsInt() As Integer
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

#End Region

#Region "TORTERIORegApp / Licence"

    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property TORTERIORegAppName() As String

    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property TORTERIORegAppID() As String

    ''' <summary>
    ''' The answer of the last licence check (IsActivated).
    ''' </summary>
    Protected pIsActivated As Boolean = False

    ''' <summary>
    ''' Asks the licence whether this module is activated, keeps the answer in pIsActivated and
    ''' returns it.
    ''' </summary>
    Public Overridable Function IsActivated(ByVal ModuleAssembly As System.Reflection.Assembly) As Boolean
        pIsActivated = TORTERIO.TORTERIOTools.TORTERIOLicence.IsModuleActivated(TORTERIORegAppName, TORTERIORegAppID, ModuleAssembly, ModuleLimitedToCompanies)
        Return pIsActivated
    End Function

#End Region

End Class
