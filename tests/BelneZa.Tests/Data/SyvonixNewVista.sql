-- The reference databases of the try (new, update and code database in one file).
CREATE TABLE AV_DatabaseVersion (Version TEXT(50));
INSERT INTO AV_DatabaseVersion VALUES ('9.0.0.0');
CREATE TABLE AV_Language (LanguageId LONG, LanguageCaption TEXT(50));
INSERT INTO AV_Language VALUES (2057, 'English');
CREATE TABLE AV_Translation (TranslationKey TEXT(50), TranslationCaption MEMO, TranslationGroupId LONG, LanguageId LONG, TranslationVersion LONG);
CREATE TABLE AV_Calculations (CalculationId LONG, [Description] TEXT(255), [Type] LONG, TotalInRow LONG, TotalInCol LONG, TranslationKey TEXT(50), [Order] LONG, isChecked YESNO, isNotMainCalc YESNO);
CREATE TABLE AV_Menus (MenuOrder LONG, ParentId LONG, MenuType LONG, Name TEXT(50), TranslationKey TEXT(50), [Action] TEXT(255), isChecked YESNO, isDisabled YESNO, Mnemonic TEXT(50), ShortCut TEXT(50), IconSrc TEXT(255), ToolTipTransKey TEXT(50), isInToolBar YESNO, isContainSubMenu YESNO, isAdminOnly YESNO, AsPlugIn YESNO, AddSeparatorAfter YESNO);
CREATE TABLE AV_ScriptKeyWords (KeyWordId LONG, LanguageId LONG, KeyWordCaption TEXT(50), KeyWordInsertion MEMO, ToolTipTranslationKey TEXT(50), KeyWordType LONG, KeyWordVersion LONG);
CREATE TABLE AV_Parameters (ParameterId LONG, Description MEMO, Type LONG, TranslationKey TEXT(50), ParameterName TEXT(50), ParameterValue TEXT(50));
