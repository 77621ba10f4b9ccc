' Upgrades the database schema and migrates stored data. Most methods fill two parallel arrays
' through AddInArray: column definitions typed by GetFieldsType, and "Column=value" defaults at
' the same positions. They then pass them to AddFields, AddTable or DropFields on the main
' connection MyQuery or, when given, the report connection MyReportQuery. Raw SQL through
' MyQuery.Execute handles a type change, a value copy and an index removal. UpdateChartTemplate
' and UpdateSettings queue UPDATE statements in a QueryTransaction while a reader is open and run
' them after it closes; UpdateChartTemplate reads the Source and SourceEngine columns that
' SyvonixVistaChartTemplate adds.
Imports System.Xml

Partial Public Class Updater

#Region " New system "

    ''' <summary>
    ''' The one AlterSQLColumns array first carries bare column names for DropFields and then typed
    ''' definitions for AddFields, which is why it is cleared between the two uses.
    ''' </summary>
    Private Sub SyvonixVistaSurveys()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "IsZoomAccess")
        Me.AddInArray(AlterSQLColumns, "ZoomLink")
        Me.AddInArray(AlterSQLColumns, "UseShortcutInTree")
        Me.AddInArray(AlterSQLColumns, "UseShortcutInTable")
        Me.DropFields("AV_Surveys", AlterSQLColumns)

        ' AddInArray adds to whatever the array already holds, so without this reset the four
        ' dropped names would reach AddFields as definitions with no matching default at their
        ' positions.
        AlterSQLColumns = Nothing
        UpdateSQLColumns = Nothing
        ' Each definition is paired with its default at the same index, e.g. index 0 holds
        ' "CaptionInTree" plus the long type text and UpdateSQLColumns index 0 holds
        ' "CaptionInTree=0"; adding one without the other shifts every later pair.
        Me.AddInArray(AlterSQLColumns, "CaptionInTree " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "CaptionInTree=0")
        Me.AddInArray(AlterSQLColumns, "CaptionInProfile " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "CaptionInProfile=0")
        Me.AddInArray(AlterSQLColumns, "IsShowDK " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "IsShowDK=0")
        Me.AddInArray(AlterSQLColumns, "IsShowNA " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "IsShowNA=0")
        Me.AddInArray(AlterSQLColumns, "DefaultLanguageId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "DefaultLanguageId=0")
        Me.AddInArray(AlterSQLColumns, "ServerId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ServerId=0")
        Me.AddInArray(AlterSQLColumns, "IsInverted " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "IsInverted=0")
        Me.AddInArray(AlterSQLColumns, "IsHierarchy " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "IsHierarchy=0")

        Me.AddFields("AV_Surveys", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Converts the existing IsOffLine column to a long type, then adds the remaining package
    ''' columns with their defaults in a single AddFields call.
    ''' </summary>
    Private Sub SyvonixVistaGroupSurveyPackages()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing
        Dim SQLString As String

        ' Run directly because ALTER COLUMN changes a column that already exists; it comes before
        ' AddFields, whose list also names IsOffLine with default 0.
        SQLString = "ALTER TABLE [AV_GroupSurveyPackages] ALTER COLUMN [IsOffLine] " & Me.GetFieldsType(eFieldsType.eLong, -1)
        MyQuery.Execute(SQLString)

        Me.AddInArray(AlterSQLColumns, "IsOffLine " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "IsOffLine=0")
        ' The three NotAllowedQuestionIn columns default to -1, while their matching Mode columns
        ' further down default to 0.
        Me.AddInArray(AlterSQLColumns, "NotAllowedQuestionInRow " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "NotAllowedQuestionInRow=-1")
        Me.AddInArray(AlterSQLColumns, "NotAllowedQuestionInCol " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "NotAllowedQuestionInCol=-1")
        Me.AddInArray(AlterSQLColumns, "NotAllowedQuestionInEdge " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "NotAllowedQuestionInEdge=-1")

        ' Text columns take the empty literal '' as their default assignment instead of a number.
        Me.AddInArray(AlterSQLColumns, "AllowedWeighting " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "AllowedWeighting=''")
        Me.AddInArray(AlterSQLColumns, "UserId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "UserId=0")
        Me.AddInArray(AlterSQLColumns, "LanguageId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "LanguageId=0")

        Me.AddInArray(AlterSQLColumns, "LevelId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "LevelId=0")

        Me.AddInArray(AlterSQLColumns, "WaveIds " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "WaveIds=''")
        Me.AddInArray(AlterSQLColumns, "AllowedWaveIds " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "AllowedWaveIds=''")
        ' TabStyleId here and SettingsId below default to 1 rather than 0.
        Me.AddInArray(AlterSQLColumns, "TabStyleId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "TabStyleId=1")

        Me.AddInArray(AlterSQLColumns, "ChartTemplateId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ChartTemplateId=0")
        Me.AddInArray(AlterSQLColumns, "SettingsId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SettingsId=1")

        Me.AddInArray(AlterSQLColumns, "NotAllowedQuestionInRowMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "NotAllowedQuestionInRowMode=0")
        Me.AddInArray(AlterSQLColumns, "NotAllowedQuestionInColMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "NotAllowedQuestionInColMode=0")
        Me.AddInArray(AlterSQLColumns, "NotAllowedQuestionInEdgeMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "NotAllowedQuestionInEdgeMode=0")

        Me.AddFields("AV_GroupSurveyPackages", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Adds two boolean menu flags, each defaulting to 0 in the existing rows' assignment list.
    ''' </summary>
    Private Sub SyvonixVistaMenus()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "AsPlugIn " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "AsPlugIn=0")
        Me.AddInArray(AlterSQLColumns, "AddSeparatorAfter " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "AddSeparatorAfter=0")

        Me.AddFields("AV_Menus", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates a new three-column link table; AddTable receives only definitions, with no default
    ''' array.
    ''' </summary>
    Private Sub SyvonixVistaGroupSurveyPlugIn()
        Dim AlterSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "PlugInId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "GroupId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "SurveyId " & Me.GetFieldsType(eFieldsType.eLong, -1))

        Me.AddTable("AV_GroupSurveyPlugIn", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates the parameters table, keyed on ParameterId, with Description as a memo column and
    ''' the name, value and translation key as text.
    ''' </summary>
    Private Sub SyvonixVistaParameters()
        Dim AlterSQLColumns() As String = Nothing

        ' The primary key is declared inline by appending a CONSTRAINT clause after the type text,
        ' with the constraint given the column's own name.
        Me.AddInArray(AlterSQLColumns, "ParameterId " & Me.GetFieldsType(eFieldsType.eLong, -1) & " CONSTRAINT ParameterId PRIMARY KEY")
        Me.AddInArray(AlterSQLColumns, "Description " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(AlterSQLColumns, "Type " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "TranslationKey " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(AlterSQLColumns, "ParameterName " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(AlterSQLColumns, "ParameterValue " & Me.GetFieldsType(eFieldsType.eText, -1))

        Me.AddTable("AV_Parameters", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates the plug-in table whose PlugInId is the value that AV_GroupSurveyPlugIn,
    ''' AV_PlugIn_Parameters, AV_PlugIn_Translation and AV_Translation store in their own PlugInId
    ''' columns.
    ''' </summary>
    Private Sub SyvonixVistaPlugIns()
        Dim AlterSQLColumns() As String = Nothing

        ' PlugInId is the only auto-increment column created in this file and serves as the
        ' table's primary key.
        Me.AddInArray(AlterSQLColumns, "PlugInId " & Me.GetFieldsType(eFieldsType.eAutoIncrement, -1) & "  CONSTRAINT PlugInId PRIMARY KEY")
        ' Order is an SQL keyword, so the column name is bracketed to be usable as an identifier.
        Me.AddInArray(AlterSQLColumns, "[Order] " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "Name " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(AlterSQLColumns, "Description " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(AlterSQLColumns, "Url " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(AlterSQLColumns, "AccessType " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "DisplayOnMenu " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(AlterSQLColumns, "IsInToolBar " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(AlterSQLColumns, "IconSrc " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(AlterSQLColumns, "AlwaysReload " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(AlterSQLColumns, "LoadOnBackground " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(AlterSQLColumns, "ViewMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "WidthOfPopup " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "HeightOfPopup " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "TopOfPopup " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "LeftOfPopup " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "PopupType " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "PopupProperties " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(AlterSQLColumns, "isDisabled " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(AlterSQLColumns, "isDeleted " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        ' deletionDate is stored as a double, the same type SyvonixVistaDbObjectTable gives its
        ' CreationDate, UpdateDate and DeletionDate columns.
        Me.AddInArray(AlterSQLColumns, "deletionDate " & Me.GetFieldsType(eFieldsType.eDouble, -1))
        Me.AddInArray(AlterSQLColumns, "version " & Me.GetFieldsType(eFieldsType.eLong, -1))

        Me.AddTable("AV_PlugIns", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates the per-plug-in parameter table, linking PlugInId to ParameterId with a name and a
    ''' value.
    ''' </summary>
    Private Sub SyvonixVistaPlugInParameters()
        Dim AlterSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "PlugInId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "ParameterId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "Name " & Me.GetFieldsType(eFieldsType.eText, -1))
        ' [Value] passes 255 as GetFieldsType's second argument, where most columns in this file
        ' pass -1.
        Me.AddInArray(AlterSQLColumns, "[Value] " & Me.GetFieldsType(eFieldsType.eText, 255))

        Me.AddTable("AV_PlugIn_Parameters", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates the table of per-language menu texts and popup titles for each plug-in.
    ''' </summary>
    Private Sub SyvonixVistaPlugInTranslation()
        Dim AlterSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "PlugInId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "LanguageId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        ' MenuTranslation and MenuToolTip pass 255 to GetFieldsType, while PopupTitle uses a memo
        ' type.
        Me.AddInArray(AlterSQLColumns, "MenuTranslation " & Me.GetFieldsType(eFieldsType.eText, 255))
        Me.AddInArray(AlterSQLColumns, "MenuToolTip " & Me.GetFieldsType(eFieldsType.eText, 255))
        Me.AddInArray(AlterSQLColumns, "PopupTitle " & Me.GetFieldsType(eFieldsType.eMemo, -1))

        Me.AddTable("AV_PlugIn_Translation", AlterSQLColumns)
    End Sub

#End Region

#Region " Data for version 52 "

    ''' <summary>
    ''' Extends AV_ChartTemplates on the main connection, then creates and extends the same table on
    ''' the report connection.
    ''' </summary>
    Private Sub SyvonixVistaChartTemplate()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "Source " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "Source=0")
        Me.AddInArray(AlterSQLColumns, "SourceEngine " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SourceEngine=0")
        Me.AddInArray(AlterSQLColumns, "ImageFormat " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ImageFormat=0")
        Me.AddFields("AV_ChartTemplates", AlterSQLColumns, UpdateSQLColumns)

        ' The arrays are not cleared after the first AddFields, so these four entries follow the
        ' three already present. Both report-side calls therefore receive seven definitions and
        ' seven defaults: Source, SourceEngine, ImageFormat, ChartTemplateId, Name, Definition and
        ' ApplyTo.
        Me.AddInArray(AlterSQLColumns, "ChartTemplateId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ChartTemplateId=0")
        Me.AddInArray(AlterSQLColumns, "Name " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "Name=''")
        Me.AddInArray(AlterSQLColumns, "Definition " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(UpdateSQLColumns, "Definition=''")
        Me.AddInArray(AlterSQLColumns, "ApplyTo " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ApplyTo=0")

        ' AddTable is given only the definitions; the defaults go to the AddFields call that
        ' follows on the same report connection.
        Me.AddTable(MyReportQuery, "AV_ChartTemplates", AlterSQLColumns)
        Me.AddFields(MyReportQuery, "AV_ChartTemplates", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' DropFields takes bare column names with no type text, here the single SaveDate column.
    ''' </summary>
    Private Sub SyvonixVistaTabStyle()
        Dim DropSQLColumns() As String = Nothing
        Me.AddInArray(DropSQLColumns, "SaveDate")
        Me.DropFields("AV_TabStyles", DropSQLColumns)
    End Sub

    Private Sub SyvonixVistaSettings()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "MergeOptionsDefinition " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(UpdateSQLColumns, "MergeOptionsDefinition=''")

        ' Version=52 is the default for the new Version column, the same value used for
        ' AV_Folders, AV_FolderContent, AV_Survey_Profiles and AV_Survey_SubPopulations.
        Me.AddInArray(AlterSQLColumns, "Version " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "Version=52")

        Me.AddFields("AV_Settings", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    Private Sub SyvonixVistaFolder()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "Settings " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(UpdateSQLColumns, "Settings=''")

        Me.AddInArray(AlterSQLColumns, "Version " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "Version=52")

        Me.AddFields("AV_Folders", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Adds a survey link, the version stamp and a memo of loading options to AV_FolderContent.
    ''' </summary>
    Private Sub SyvonixVistaFolderContent()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "SurveyId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SurveyId=0")

        Me.AddInArray(AlterSQLColumns, "Version " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "Version=52")

        Me.AddInArray(AlterSQLColumns, "LoadingOptions " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(UpdateSQLColumns, "LoadingOptions=''")

        Me.AddFields("AV_FolderContent", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates a three-column table pairing a user with an item and its item type.
    ''' </summary>
    Private Sub SyvonixVistaUserAdmin()
        Dim AlterSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "UserId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "ItemId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "ItemType " & Me.GetFieldsType(eFieldsType.eLong, -1))

        Me.AddTable("AV_Users_Admin", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' Creates a table listing, per survey, the language ids taken off that survey.
    ''' </summary>
    Private Sub SyvonixVistaSurveyRemovedLanguages()
        Dim AlterSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "SurveyId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(AlterSQLColumns, "LanguageId " & Me.GetFieldsType(eFieldsType.eLong, -1))

        Me.AddTable("AV_Survey_RemovedLanguages", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' The steps here are ordered: add IsDisabled, copy the old flag into it, extend the report
    ''' copy, and only then drop the old columns.
    ''' </summary>
    Private Sub SyvonixVistaLanguage()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "IsDisabled " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "IsDisabled=0")
        Me.AddInArray(AlterSQLColumns, "IsRightToLeft " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "IsRightToLeft=0")
        Me.AddFields("AV_Language", AlterSQLColumns, UpdateSQLColumns)

        Dim SQLString As String
        ' Copies isNotAvailable into IsDisabled; this must run after AddFields has created
        ' IsDisabled and before DropFields removes isNotAvailable at the end of this method.
        SQLString = "UPDATE AV_Language SET IsDisabled = isNotAvailable;"
        MyQuery.Execute(SQLString)

        ' The arrays still hold IsDisabled and IsRightToLeft, so the report-side AV_Language
        ' receives those two plus these four: six definitions, with defaults such as
        ' LanguageId=-1, DecimalSymbol='.' and ThousandsSeparator=','.
        Me.AddInArray(AlterSQLColumns, "LanguageId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "LanguageId=-1")
        Me.AddInArray(AlterSQLColumns, "LanguageCaption " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "LanguageCaption=''")
        Me.AddInArray(AlterSQLColumns, "DecimalSymbol " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "DecimalSymbol='.'")
        Me.AddInArray(AlterSQLColumns, "ThousandsSeparator " & Me.GetFieldsType(eFieldsType.eText, -1))
        Me.AddInArray(UpdateSQLColumns, "ThousandsSeparator=','")

        Me.AddTable(MyReportQuery, "AV_Language", AlterSQLColumns)
        Me.AddFields(MyReportQuery, "AV_Language", AlterSQLColumns, UpdateSQLColumns)

        ' Cleared so that DropFields receives only the bare names of the columns to remove.
        AlterSQLColumns = Nothing
        UpdateSQLColumns = Nothing

        Me.AddInArray(AlterSQLColumns, "isNotAvailable")

        ' The index named NumberOfDecimal is removed before DropFields drops the NumberOfDecimal
        ' column.
        SQLString = "DROP INDEX  NumberOfDecimal ON AV_Language"
        MyQuery.Execute(SQLString)

        Me.AddInArray(AlterSQLColumns, "NumberOfDecimal")
        Me.AddInArray(AlterSQLColumns, "ReferenceLanguageId")

        Me.DropFields("AV_Language", AlterSQLColumns)
    End Sub

    ''' <summary>
    ''' Adds a customization flag and a PlugInId to translations, both defaulting to 0.
    ''' </summary>
    Private Sub SyvonixVistaTranslation()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "IsCustomized " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "IsCustomized=0")
        Me.AddInArray(AlterSQLColumns, "PlugInId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "PlugInId=0")

        Me.AddFields("AV_Translation", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Adds the version stamp and an AsMyView flag, defaulting to 0, to survey profiles.
    ''' </summary>
    Private Sub SyvonixVistaSurveyProfiles()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "Version " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "Version=52")
        Me.AddInArray(AlterSQLColumns, "AsMyView " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "AsMyView=0")

        Me.AddFields("AV_Survey_Profiles", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Only the Version column is added here, stamped 52.
    ''' </summary>
    Private Sub SyvonixVistaSubPopulation()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "Version " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "Version=52")

        Me.AddFields("AV_Survey_SubPopulations", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    Private Sub SyvonixVistaSurveyWeightings()
        Dim SQLString As String

        ' Rows with UserId 0 are given user 1, the same value that SyvonixVistaDbObjectTable
        ' uses as the default for UserId, UpdatedBy and CreatedBy.
        SQLString = "UPDATE AV_Survey_Weightings SET UserId=1 WHERE UserId=0"
        MyQuery.Execute(SQLString)
    End Sub

    ''' <summary>
    ''' Adds LevelID with default 0 to AV_Survey_Variables; the column name is spelled LevelID here,
    ''' unlike LevelId in AV_GroupSurveyPackages.
    ''' </summary>
    Private Sub SyvonixVistaCalculatedQuestions()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        Me.AddInArray(AlterSQLColumns, "LevelID " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "LevelID=0")
        Me.AddFields("AV_Survey_Variables", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    ''' <summary>
    ''' Extends AV_Servers with identity, mode, port and timeout columns; two port defaults come
    ''' from the registry instead of constants.
    ''' </summary>
    Private Sub SyvonixVistaServers()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing
        Dim AVTM_Port As String
        Dim AV_Port As String

        Me.AddInArray(AlterSQLColumns, "[GUID] " & Me.GetFieldsType(eFieldsType.eText, 255))
        Me.AddInArray(UpdateSQLColumns, "[GUID]=''")
        Me.AddInArray(AlterSQLColumns, "ServerType " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ServerType=0")
        Me.AddInArray(AlterSQLColumns, "Description " & Me.GetFieldsType(eFieldsType.eMemo, -1))
        Me.AddInArray(UpdateSQLColumns, "Description=''")
        Me.AddInArray(AlterSQLColumns, "ServerReferenceId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "ServerReferenceId=0")

        ' The three Mode columns default to 1, while the port and timeout columns default to 0
        ' unless a registry value is found.
        Me.AddInArray(AlterSQLColumns, "SyvonixVistaServerMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SyvonixVistaServerMode=1")
        Me.AddInArray(AlterSQLColumns, "SyvonixVistaServerPort " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SyvonixVistaServerPort=0")
        Me.AddInArray(AlterSQLColumns, "SyvonixVistaServerTimeout " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SyvonixVistaServerTimeout=0")

        Me.AddInArray(AlterSQLColumns, "AVTasksManagerMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "AVTasksManagerMode=1")
        Me.AddInArray(AlterSQLColumns, "AVTasksManagerPort " & Me.GetFieldsType(eFieldsType.eLong, -1))
        ' The registry value under REG_PATH is concatenated unquoted into the assignment, so a
        ' stored 8080 yields "AVTasksManagerPort=8080". An empty result becomes "0" because
        ' "AVTasksManagerPort=" alone is not a valid assignment.
        AVTM_Port = SyvonixCommon.DbRegistry.ReadKey(REG_PATH, "AVTasksManagerPort")
        If AVTM_Port.Length = 0 Then
            AVTM_Port = "0"
        End If
        Me.AddInArray(UpdateSQLColumns, "AVTasksManagerPort=" & AVTM_Port)

        Me.AddInArray(AlterSQLColumns, "SyvonixVistaManagerPort " & Me.GetFieldsType(eFieldsType.eLong, -1))
        ' Same registry fallback as the tasks manager port: an empty key value becomes 0.
        AV_Port = SyvonixCommon.DbRegistry.ReadKey(REG_PATH, "SyvonixVistaManagerPort")
        If AV_Port.Length = 0 Then
            AV_Port = "0"
        End If
        Me.AddInArray(UpdateSQLColumns, "SyvonixVistaManagerPort=" & AV_Port)

        Me.AddInArray(AlterSQLColumns, "SyvonixVistaWebSiteMode " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "SyvonixVistaWebSiteMode=1")
        Me.AddInArray(AlterSQLColumns, "DisableSurveyBrowsing " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "DisableSurveyBrowsing=0")

        Me.AddFields("AV_Servers", AlterSQLColumns, UpdateSQLColumns)
    End Sub

#End Region

#Region " New field for plugin 53"

    ''' <summary>
    ''' Adds one set of seven audit columns to many tables, reusing the same pair of arrays for
    ''' every AddFields call, so each table receives identical definitions and defaults.
    ''' </summary>
    Private Sub SyvonixVistaDbObjectTable()
        Dim AlterSQLColumns() As String = Nothing
        Dim UpdateSQLColumns() As String = Nothing

        ' The three date columns are doubles defaulting to 0.
        Me.AddInArray(AlterSQLColumns, "CreationDate " & Me.GetFieldsType(eFieldsType.eDouble, -1))
        Me.AddInArray(UpdateSQLColumns, "CreationDate=0")
        ' UserId and UpdatedBy default to 1, while DeletedBy defaults to 0.
        Me.AddInArray(AlterSQLColumns, "UserId " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "UserId=1")
        Me.AddInArray(AlterSQLColumns, "UpdateDate " & Me.GetFieldsType(eFieldsType.eDouble, -1))
        Me.AddInArray(UpdateSQLColumns, "UpdateDate=0")
        Me.AddInArray(AlterSQLColumns, "UpdatedBy " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "UpdatedBy=1")
        Me.AddInArray(AlterSQLColumns, "isDeleted " & Me.GetFieldsType(eFieldsType.eBoolean, -1))
        Me.AddInArray(UpdateSQLColumns, "isDeleted=0")
        Me.AddInArray(AlterSQLColumns, "DeletionDate " & Me.GetFieldsType(eFieldsType.eDouble, -1))
        Me.AddInArray(UpdateSQLColumns, "DeletionDate=0")
        Me.AddInArray(AlterSQLColumns, "DeletedBy " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "DeletedBy=0")

        ' Only ChartTemplates, Companies, Groups, Rights, Language and Users are also extended on
        ' the report connection; the other tables change on the main connection only.
        Me.AddFields("AV_ChartTemplates", AlterSQLColumns, UpdateSQLColumns)
        Me.AddFields(MyReportQuery, "AV_ChartTemplates", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Companies", AlterSQLColumns, UpdateSQLColumns)
        Me.AddFields(MyReportQuery, "AV_Companies", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Groups", AlterSQLColumns, UpdateSQLColumns)
        Me.AddFields(MyReportQuery, "AV_Groups", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Rights", AlterSQLColumns, UpdateSQLColumns)
        Me.AddFields(MyReportQuery, "AV_Rights", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Language", AlterSQLColumns, UpdateSQLColumns)
        Me.AddFields(MyReportQuery, "AV_Language", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Surveys", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Settings", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Survey_Profiles", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Survey_SubPopulations", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Survey_Variables", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Survey_Weightings", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_TabStyles", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Folders", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_FolderContent", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Packages", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Emails", AlterSQLColumns, UpdateSQLColumns)

        Me.AddFields("AV_Servers", AlterSQLColumns, UpdateSQLColumns)

        ' CreatedBy is appended after every other table has been processed, so AV_Users on both
        ' connections is the only table that receives eight columns.
        Me.AddInArray(AlterSQLColumns, "CreatedBy " & Me.GetFieldsType(eFieldsType.eLong, -1))
        Me.AddInArray(UpdateSQLColumns, "CreatedBy=1")

        Me.AddFields("AV_Users", AlterSQLColumns, UpdateSQLColumns)
        Me.AddFields(MyReportQuery, "AV_Users", AlterSQLColumns, UpdateSQLColumns)
    End Sub

    Private Sub DropTables()
        ' all data should be already imported
        Me.DropTable("AV_Zooms")
        ' Each DropTable call removes a whole table; no method in this file reads these tables
        ' before they go.
        Me.DropTable("AV_UserSurveySettings")
        Me.DropTable("AV_UserProfileSettings")
        Me.DropTable("AV_UserSettings")
    End Sub

    ''' <summary>
    ''' Copies chart template files into the Definition column, then renames the copied files. It
    ''' returns False, with no files renamed, if the database update fails.
    ''' </summary>
    Private Function UpdateChartTemplate() As Boolean
        Trace("Update the chart templates...")

        ' {0} becomes the ChartTemplateId and {1} the extension, e.g. id 7 with the ceTechnic
        ' engine gives ChartTemplate_7.xml under GlobalDir. GlobalDir is concatenated directly, so
        ' it must end with a path separator. An engine other than ceOrina or ceTechnic leaves {1}
        ' empty.
        Dim ChartPath As String = Me.AppSettings(SyvonixCommon.AppSettings.eKey.GlobalDir) & "UserResources\Charts\ChartTemplate_{0}{1}"
        Dim ChartFullPath As String
        Dim FileExt As String

        ' Get the ole object charts
        Dim SQLString As String = "SELECT * FROM AV_ChartTemplates WHERE Source=" & CInt(SyvonixCommon.eChartSource.eVBora)
        Dim reader As IDataReader = Me.MyQuery.GetReader(SQLString)

        ' Statements and renames are collected during the read and acted on only after the reader
        ' is closed.
        Dim MyTransaction As New SyvonixDAL.QueryTransaction
        Dim RenamedFileHash As New Hashtable
        While reader.Read
            FileExt = String.Empty
            If reader("SourceEngine") = SyvonixChart.eChartEngine.ceOrina Then FileExt = ".nsv"
            If reader("SourceEngine") = SyvonixChart.eChartEngine.ceTechnic Then FileExt = ".xml"

            ChartFullPath = String.Format(ChartPath, reader("ChartTemplateId"), FileExt)
            ' Rows whose file is absent are skipped, so they get neither an update statement nor a
            ' rename entry.
            If Not IO.File.Exists(ChartFullPath) Then Continue While

            Me.Trace(Updater.PREFIX_ITEM_MESSAGE & String.Format("Updating chart {0}({1})", reader("Name"), reader("ChartTemplateId")))

            ' The file content is encoded by FileIO.EncodeFile and escaped by Query.FormatString
            ' to fit inside the single-quoted literal stored in Definition.
            SQLString = "UPDATE AV_ChartTemplates set Definition='" & SyvonixDAL.Query.FormatString(SyvonixCommon.FileIO.EncodeFile(ChartFullPath)) & "' " &
                        "WHERE ChartTemplateId=" & reader("ChartTemplateId")
            MyTransaction.Add(SQLString)
            ' Maps each source path to a new name by inserting .REMOVABLE before the extension,
            ' e.g. ChartTemplate_7.xml becomes ChartTemplate_7.REMOVABLE.xml; Replace acts on
            ' every occurrence of the extension text in the full path.
            RenamedFileHash.Add(ChartFullPath, ChartFullPath.Replace(FileExt, ".REMOVABLE" & FileExt))
        End While
        reader.Close()
        ' All updates run as one transaction; on failure the method returns before RenameFiles, so
        ' the files stay under their original names.
        If Not Me.MyQuery.Execute(MyTransaction) Then
            Me.Trace(PREFIX_ERROR_MESSAGE & "Cannot save the chart templates")
            Return False
        End If

        ' Rename files
        Me.RenameFiles(RenamedFileHash)

        Me.Trace("Chart templates updated!")
        Return True

    End Function

    ''' <summary>
    ''' Runs the pre-52 settings update, then replaces calculation captions stored in AV_Settings
    ''' XML with their translation keys.
    ''' </summary>
    Private Function UpdateSettings() As Boolean
        ' A failed pre-52 update stops this method before any calculation definition is read.
        If Not (Me.UpdateSettingsBefore52()) Then Return False

        Me.Trace("Update the calculations from settings")
        Me.Trace("Please wait, this process can take several minutes...")
        Me.Trace(PREFIX_ITEM_MESSAGE & "Get translations of calculations")

        ' Get the translation keys of the different calculations
        Dim CaptionKeys As New Hashtable
        ' Builds a caption-to-key lookup from translation group 10; when a caption repeats, the
        ' first row read wins, and the ContainsKey check keeps Hashtable.Add from throwing on the
        ' duplicate.
        Dim SQLString As String = "SELECT * FROM AV_Translation WHERE TranslationGroupId=10"
        Dim reader As IDataReader = Me.MyQuery.GetReader(SQLString)
        While reader.Read
            If CaptionKeys.ContainsKey(reader("TranslationCaption")) Then Continue While
            CaptionKeys.Add(reader("TranslationCaption"), reader("TranslationKey"))
        End While
        reader.Close()

        ' Than, update the calculated variable headers . . .get the settings headers
        SQLString = "SELECT * FROM AV_Settings"
        reader = Me.MyQuery.GetReader(SQLString)
        ' Rewrites are queued here and executed together after the settings reader closes.
        Dim MyTransaction As New SyvonixDAL.QueryTransaction
        While reader.Read

            Me.Trace(Updater.PREFIX_ITEM_MESSAGE & String.Format("Verify the calculations of settings {0}({1})", reader("Caption"), reader("SettingsId")))

            ' CalculationsDefinition is parsed as an XML document whose root element's children
            ' are calculation headers carrying a Caption attribute.
            Dim XmlFile As String = reader("CalculationsDefinition")

            Dim Doc As New XmlDocument
            Doc.LoadXml(XmlFile)

            Dim HasChanged As Boolean = False
            For Index As Integer = 0 To Doc.DocumentElement.ChildNodes.Count - 1
                Dim NodeHeader As XmlNode = Doc.DocumentElement.ChildNodes(Index)
                Dim Attributes As XmlAttributeCollection = NodeHeader.Attributes
                ' Get the infos from header
                Dim Caption As String = SyvonixCommon.Converter.GetXmlValue(String.Empty, Attributes("Caption"))
                If CaptionKeys.ContainsKey(Caption) Then
                    Doc.DocumentElement.ChildNodes(Index).Attributes("Caption").Value = CStr(CaptionKeys(Caption))
                    HasChanged = True
                End If
            Next
            ' Only documents with at least one replaced caption are written back, serialized from
            ' Doc.OuterXml and escaped by FormatString.
            If HasChanged Then
                SQLString = "UPDATE AV_Settings SET CalculationsDefinition='" & SyvonixDAL.Query.FormatString(Doc.OuterXml) & "' " &
                            "WHERE SettingsId=" & reader("SettingsId")
                MyTransaction.Add(SQLString)
            End If
        End While
        reader.Close()
        Me.MyQuery.Execute(MyTransaction)
        Return True
    End Function

#End Region

End Class
