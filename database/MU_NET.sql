-- MU_NET: the database of the Meter Utility Tool, for the SQL Server stand-in (stubs/SqlServer).
-- Built into a data file with:  dotnet <out>/SqlServer.dll --build-mdf database/MU_NET.sql MU_NET.mdf
--
-- Dialect: batches are separated by a line holding only GO. A batch is either plain SQLite SQL (run as
-- is) or "CREATE PROCEDURE Name @p type [= default], ... AS <body>", whose body is SQLite statements
-- separated by ";" that use the parameters as @p. Each statement returning rows is one result set;
-- the callers (004 clsSQL) read only the first. Column types seen by the client come from the declared
-- column types, so columns are declared with SQL Server type names.
--
-- Contents: the tables and columns the callers read, the 35 procedures 004 clsSQL calls (names,
-- parameters and result columns exactly as the callers spell them), and the seed rows the jobs need.
-- Text keys (user names, locales, language-text keys, sign-ons) compare case-insensitively, as on a
-- SQL Server with its default collation.

-- ================================================================================================
-- Users, levels, options, window positions
-- ================================================================================================

CREATE TABLE userlevels (
    userlevelid INT NOT NULL PRIMARY KEY,
    levelname NVARCHAR(50) NOT NULL
);

CREATE TABLE accesslevels (
    accesslevelid INT NOT NULL PRIMARY KEY,
    meteraccessdesc NVARCHAR(50) NOT NULL        -- ends in the access-level digit (callers take the last character)
);

CREATE TABLE languages (
    languagesid INT NOT NULL PRIMARY KEY,
    locale VARCHAR(10) NOT NULL COLLATE NOCASE UNIQUE,
    language NVARCHAR(50) NOT NULL
);

CREATE TABLE users (
    username NVARCHAR(50) NOT NULL COLLATE NOCASE PRIMARY KEY,
    password NVARCHAR(25) NOT NULL,              -- as 001 clsEncDec.Encrypt gives it
    userlevelid INT NOT NULL,
    accesslevelid SMALLINT NOT NULL,
    languagesid INT NOT NULL DEFAULT 1,
    creationdate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE useroptions (
    username NVARCHAR(50) NOT NULL COLLATE NOCASE PRIMARY KEY,
    alwaysontop BIT NOT NULL DEFAULT 0,
    infotips BIT NOT NULL DEFAULT 1,
    infotipstyle SMALLINT NOT NULL DEFAULT 0,
    infotipforecolour INT NOT NULL DEFAULT -16777216,   -- ARGB black
    infotipbackcolour INT NOT NULL DEFAULT -31,         -- ARGB info yellow (FFFFFFE1)
    commport SMALLINT NOT NULL DEFAULT 1,
    baudrate SMALLINT NOT NULL DEFAULT 99,              -- 99 = automatic
    flagpassword VARCHAR(8) NOT NULL DEFAULT '',
    signondelay INT NOT NULL DEFAULT 50,
    usetopleftanchoring BIT NOT NULL DEFAULT 0,
    dateformat VARCHAR(15) NOT NULL DEFAULT 'dd/mm/yyyy',
    timeformat VARCHAR(15) NOT NULL DEFAULT 'hh:nn:ss',
    stickywindowposition BIT NOT NULL DEFAULT 1
);

CREATE TABLE formvalues (
    username NVARCHAR(50) NOT NULL COLLATE NOCASE PRIMARY KEY,
    maintop INT NOT NULL DEFAULT 0,
    mainleft INT NOT NULL DEFAULT 0,
    iotop INT NOT NULL DEFAULT 0,
    ioleft INT NOT NULL DEFAULT 0,
    objecttop INT NOT NULL DEFAULT 0,
    objectleft INT NOT NULL DEFAULT 0,
    cbmpath VARCHAR(255) NOT NULL DEFAULT '',
    mucpath VARCHAR(255) NOT NULL DEFAULT '',
    recentfiles VARCHAR(1024) NOT NULL DEFAULT ''
);

-- Level names as the user import maps them (006 clsUser.cs: omnipotence, level 3, level 2, level 1).
INSERT INTO userlevels (userlevelid, levelname) VALUES
    (1, 'Level 1'), (2, 'Level 2'), (3, 'Level 3'), (99, 'Omnipotence');

INSERT INTO accesslevels (accesslevelid, meteraccessdesc) VALUES
    (1, 'Meter Access Level 1'), (2, 'Meter Access Level 2'), (3, 'Meter Access Level 3'), (4, 'Meter Access Level 4');

INSERT INTO languages (languagesid, locale, language) VALUES
    (1, 'en-GB', 'English (United Kingdom)'), (2, 'de-DE', 'Deutsch (Deutschland)');

-- Users and their plain passwords (stored encrypted: first character = key k, then each character i
-- (1-based) XOR (k - i mod k)):
--   admin / admin (key 65), level 3, meter access 1
--   developer / developer (key 76), level 99, meter access 1
--   operator / operator (key 83), level 1, meter access 2, language de-DE
INSERT INTO users (username, password, userlevelid, accesslevelid, languagesid, creationdate) VALUES
    ('admin', 'A![STR', 3, 1, 1, '2024-01-01 08:00:00'),
    ('developer', 'L//?-+)5!1', 99, 1, 1, '2024-01-01 08:00:00'),
    ('operator', 'S=!5=/9#9', 1, 2, 2, '2024-01-02 08:00:00');

-- Flag passwords: 8 characters for meter access 1, 7 for access 2 (the code appends "0").
INSERT INTO useroptions (username, alwaysontop, infotips, infotipstyle, infotipforecolour, infotipbackcolour,
                         commport, baudrate, flagpassword, signondelay, usetopleftanchoring, dateformat, timeformat,
                         stickywindowposition) VALUES
    ('admin', 0, 1, 0, -16777216, -31, 1, 99, 'ABCD1234', 50, 0, 'dd/mm/yyyy', 'hh:nn:ss', 1),
    ('developer', 0, 1, 1, -16777216, -31, 1, 9600, 'ABCD1234', 50, 0, 'dd/mm/yyyy', 'hh:nn:ss', 1),
    ('operator', 0, 1, 0, -16777216, -31, 1, 99, 'ABCD123', 50, 0, 'dd/mm/yyyy', 'hh:nn:ss', 1);

INSERT INTO formvalues (username, maintop, mainleft, iotop, ioleft, objecttop, objectleft, cbmpath, mucpath, recentfiles) VALUES
    ('admin', 100, 100, 150, 150, 200, 200, 'C:\MUT\cbm', 'C:\MUT\muc', ''),
    ('developer', 100, 100, 150, 150, 200, 200, 'C:\MUT\cbm', 'C:\MUT\muc', ''),
    ('operator', 120, 80, 160, 140, 220, 180, 'C:\MUT\cbm', 'C:\MUT\muc', '');

-- ================================================================================================
-- Language texts
-- ================================================================================================

-- One text per (object, identifier, language). Screens: objname = screen name, identifierid = control
-- name (or the screen's own name for its title). Messages of ucBase.TranslateErrorMessage and the
-- "save changes" prompts: objname = message key, identifierid = 'information'. Attribute names:
-- objname = 'attItems', identifierid = the Attribute ID. Security keys: objname = 'ucSecurity'.
CREATE TABLE languagetext (
    objname NVARCHAR(100) NOT NULL COLLATE NOCASE,
    identifierid NVARCHAR(50) NOT NULL COLLATE NOCASE,
    languagesid INT NOT NULL,
    displaytext NVARCHAR(250) NOT NULL,
    PRIMARY KEY (objname, identifierid, languagesid)
);

WITH t(objname, identifierid, en, de) AS (VALUES
    ('ucBase', 'tsbRevert', 'Revert', 'Zurücksetzen'),
    ('ucBase', 'tsbRecall', 'Recall', 'Abrufen'),
    ('ucBase', 'tsbSave', 'Save', 'Speichern'),
    ('ucBase', 'tsbPrint', 'Print', 'Drucken'),
    ('ucBase', 'tsbClose', 'Close', 'Schließen'),
    ('ucManageUsers', 'ucManageUsers', 'Manage Users', 'Benutzerverwaltung'),
    ('ucManageUsers', 'tabGeneral', 'General', 'Allgemein'),
    ('ucManageUsers', 'lblGuiUsername', 'Username:', 'Benutzername:'),
    ('ucManageUsers', 'lblGuiPassword', 'Password:', 'Passwort:'),
    ('ucManageUsers', 'lblGuiConfirm', 'Confirm:', 'Bestätigen:'),
    ('ucManageUsers', 'lblGuiLevel', 'User Level:', 'Benutzerstufe:'),
    ('ucManageUsers', 'lblMAccess', 'Access Level:', 'Zugriffsstufe:'),
    ('ucManageUsers', 'tsbNewUser', 'New', 'Neu'),
    ('ucManageUsers', 'tsbEdit', 'Edit', 'Bearbeiten'),
    ('ucManageUsers', 'tsbSave', 'Save', 'Speichern'),
    ('ucManageUsers', 'tsbDelete', 'Delete', 'Löschen'),
    ('ucManageUsers', 'tsbImport', 'Import', 'Importieren'),
    ('ucManageUsers', 'tsbExport', 'Export', 'Exportieren'),
    ('ucManageUsers', 'tsbClose', 'Close', 'Schließen'),
    ('ucManageUsers', 'colUsername', 'User Name', 'Benutzername'),
    ('ucManageUsers', 'colUserlevel', 'User Level', 'Benutzerstufe'),
    ('ucManageUsers', 'colAccesslevel', 'Access Level', 'Zugriffsstufe'),
    ('ucManageUsers', 'msgUserExport', 'Exporting Users', 'Benutzer werden exportiert'),
    ('ucManageUsers', 'msgUserExportCancel', 'Exporting Of Users Cancelled', 'Export der Benutzer abgebrochen'),
    ('ucManageUsers', 'msgUserExported', 'Users Exported', 'Benutzer exportiert'),
    ('ucManageUsers', 'msgUserExportFail', 'User Export failed', 'Export der Benutzer fehlgeschlagen'),
    ('ucManageUsers', 'msgInvalidPath', 'Path does not exist', 'Pfad existiert nicht'),
    ('ucManageUsers', 'msgUserImport', 'Importing Users', 'Benutzer werden importiert'),
    ('ucManageUsers', 'msgUserImportCanc', 'Importing Users cancelled', 'Import der Benutzer abgebrochen'),
    ('ucManageUsers', 'msgUserImported', 'Users Imported', 'Benutzer importiert'),
    ('ucManageUsers', 'msgUserImportFailed', 'Importing of Users failed', 'Import der Benutzer fehlgeschlagen'),
    ('ucManageUsers', 'msgUserImportNoFile', 'Import file does not exist', 'Importdatei existiert nicht'),
    ('ucUserOptions', 'ucUserOptions', 'User Options', 'Benutzeroptionen'),
    ('ucUserOptions', 'tabGeneral', 'General', 'Allgemein'),
    ('ucUserOptions', 'tabComms', 'Communications', 'Kommunikation'),
    ('ucUserOptions', 'chkAlwaysOnTop', 'Always on top', 'Immer im Vordergrund'),
    ('ucUserOptions', 'chkInfotips', 'Infotips on Treeview', 'Infotipps in der Baumansicht'),
    ('ucUserOptions', 'optStandard', 'Standard', 'Standard'),
    ('ucUserOptions', 'optBalloon', 'Balloon', 'Sprechblase'),
    ('ucUserOptions', 'chkUseTopLeft', 'Use top-left anchoring', 'Oben links verankern'),
    ('ucUserOptions', 'chkStickyPosition', 'Sticky Window Position', 'Fensterposition merken'),
    ('ucUserOptions', 'lblGuiCommsPort', 'Communications Port', 'Schnittstelle'),
    ('ucUserOptions', 'lblGuiBaudRate', 'Baud Rate', 'Baudrate'),
    ('ucUserOptions', 'lblGuiFlagPassword', 'Flag Password', 'Flag-Passwort'),
    ('ucUserOptions', 'lblGuiSignOnDelay', 'Sign On Delay (ms)', 'Anmeldeverzögerung (ms)'),
    ('ucUserOptions', 'msgusersettingssaved', 'User Options Saved', 'Benutzeroptionen gespeichert'),
    ('ucUserOptions', 'msgusersettingssavederror', 'Failed To Save User Options', 'Benutzeroptionen konnten nicht gespeichert werden'),
    ('ucReport', 'ucReport', 'Report', 'Bericht'),
    ('ucReport', 'cmdMode', 'Show FRAM', 'FRAM anzeigen'),
    ('ucReport', 'msgprintstarted', 'Starting Print Job', 'Druckauftrag wird gestartet'),
    ('ucReport', 'msgprintsuccess', 'Report Successfully Printed', 'Bericht erfolgreich gedruckt'),
    ('ucReport', 'Date', 'Date', 'Datum'),
    ('ucReport', 'Time', 'Time', 'Uhrzeit'),
    ('ucReport', 'Meter', 'Meter', 'Zähler'),
    ('ucReport', 'Hardware Description', 'Hardware Description', 'Hardwarebeschreibung'),
    ('ucReport', 'Software Description', 'Software Description', 'Softwarebeschreibung'),
    ('ucReport', 'Configuration Settings', 'Configuration Settings', 'Konfigurationseinstellungen'),
    ('ucReport', '[no current data]', '[no current data]', '[keine aktuellen Daten]'),
    ('ucLoadDatabase', 'ucLoadDatabase', 'Load Database', 'Datenbank laden'),
    ('ucLoadDatabase', 'tbLoadDatabase', 'Load Database', 'Datenbank laden'),
    ('ucLoadDatabase', 'gbSelect', 'Select Database MDF File', 'MDF-Datenbankdatei auswählen'),
    ('ucLoadDatabase', 'btnLoad', 'Load', 'Laden'),
    ('ucLoadDatabase', 'msgnoldf', 'Failed to Locate the LDF Log File. Please Ensure the MDF and LDF Files Are Located In the Same Directory',
                                  'LDF-Protokolldatei nicht gefunden. MDF- und LDF-Datei müssen im selben Verzeichnis liegen'),
    ('ucLoadDatabase', 'msgnomdf', 'Failed to Locate the MDF Database File. Please Retry.', 'MDF-Datenbankdatei nicht gefunden. Bitte erneut versuchen.'),
    ('ucLoadDatabase', 'msgwrongfile', 'Wrong Database File Selected. Please Reselect', 'Falsche Datenbankdatei gewählt. Bitte neu wählen'),
    ('ucLoadDatabase', 'msgcomplete', 'Database Files Moved. Please Restart Application For Changes To Take Effect.',
                                     'Datenbankdateien verschoben. Bitte die Anwendung neu starten.'),
    ('msgsavechanges', 'information', 'Save Changes?', 'Änderungen speichern?'),
    ('msgsavechangestitle', 'information', 'There are unsaved changes.', 'Es gibt ungespeicherte Änderungen.'),
    ('msgrecallconfirm1', 'information', 'Are you sure you want to recall the ', 'Wirklich abrufen: '),
    ('msgrecallconfirm2', 'information', ' from the meter? ', ' vom Zähler? '),
    ('msgsavecomplete', 'information', 'Save Complete', 'Gespeichert'),
    ('msgdeleteuser', 'information', 'Are you sure you want to delete this user?', 'Diesen Benutzer wirklich löschen?'),
    ('msgUnknownSignOn', 'information', 'Unknown SignOn', 'Unbekannte Zählerkennung'),
    ('msgNoResponse', 'information', 'No response to command', 'Keine Antwort auf den Befehl'),
    ('msgMeterConfigNotSupported', 'information', 'The Meter Configuration Is Not Supported', 'Die Zählerkonfiguration wird nicht unterstützt'),
    ('attItems', '101', 'Maximum Demand', 'Maximalleistung'),
    ('attItems', '102', 'kVArh', 'kVArh'),
    ('attItems', '201', 'Scheme ID', 'Schema-ID'),
    ('attItems', '202', 'Reverse Power Level(Active Only kWh)', 'Rückleistungsschwelle (nur Wirkenergie kWh)'),
    ('attItems', '203', 'Calculate kVah/RMS Value', 'kVAh/Effektivwert berechnen'),
    ('attItems', '301', 'Energy Channel CH1', 'Energiekanal CH1'),
    ('attItems', '302', 'Energy Channel CH2', 'Energiekanal CH2'),
    ('attItems', '401', 'MD Period', 'Messperiode'),
    ('attItems', '402', 'MD Sliding Window', 'Gleitendes Fenster'),
    ('attItems', '501', 'Display Scroll Time', 'Anzeige-Rollzeit'),
    ('attItems', '701', 'Disable Daylight Saving', 'Sommerzeit abschalten'),
    ('attItems', '702', 'DST Start Month', 'Sommerzeit Startmonat'),
    ('attItems', '703', 'DST End Month', 'Sommerzeit Endmonat'),
    ('ucSecurity', 'ConfigureDisplays', 'Configure Displays', 'Anzeigen konfigurieren'),
    ('ucSecurity', 'SetSchemeID', 'Set Scheme ID', 'Schema-ID setzen'),
    ('ucDisplays', 'C001', 'Active Energy Import', 'Wirkenergie Bezug'),
    ('ucDisplays', 'C002', 'Active Energy Export', 'Wirkenergie Lieferung')
)
INSERT INTO languagetext (objname, identifierid, languagesid, displaytext)
    SELECT objname, identifierid, 1, en FROM t
    UNION ALL
    SELECT objname, identifierid, 2, de FROM t;

-- ================================================================================================
-- Meter definitions
-- ================================================================================================

-- Sign-on keys are stored in the form the code sends them: the identification reply without its first
-- five characters ("/LGZ5") and CR LF, and for non-AMP meters with characters 1, 4 and 6 replaced by x.
CREATE TABLE configbytes (
    signon VARCHAR(25) NOT NULL COLLATE NOCASE PRIMARY KEY,
    meterfamilyid INT NOT NULL,
    hwaddress VARCHAR(8) NOT NULL,
    swaddress VARCHAR(8) NOT NULL,
    hwbytelen INT NOT NULL,
    swbytelen INT NOT NULL,
    rlcmetertype BIT NOT NULL
);

-- One row per minor hardware variant of a (sign-on, HW bytes) pair; every row repeats the core values.
CREATE TABLE hwvariants (
    signon VARCHAR(25) NOT NULL COLLATE NOCASE,
    hwbytes VARCHAR(20) NOT NULL COLLATE NOCASE,
    sortorder INT NOT NULL,
    meterfamilyid INT NOT NULL,
    coreoptionid INT NOT NULL,                   -- CoreMeterID; 70 and 79 are refused outside config mode
    meterdesign NVARCHAR(50) NOT NULL,
    corehwversion VARCHAR(20) NOT NULL,
    corehwdescription NVARCHAR(100) NOT NULL,
    minorhwversion VARCHAR(1) NOT NULL,          -- one character: the code matches the last one
    minorhwdescription NVARCHAR(100) NOT NULL,
    nprenabled BIT NOT NULL,
    usepaforconfig BIT NULL                      -- NULL means True
);

-- One row per software option enabled by a (sign-on, SW bytes) pair; the description is the name of an
-- attribute of the Config Options category.
CREATE TABLE swvariants (
    signon VARCHAR(25) NOT NULL COLLATE NOCASE,
    swbytes VARCHAR(20) NOT NULL COLLATE NOCASE,
    sortorder INT NOT NULL,
    swdescription NVARCHAR(100) NOT NULL
);

CREATE TABLE crossreference (
    hardwarestring VARCHAR(500) NOT NULL COLLATE NOCASE,
    crossreference NVARCHAR(100) NOT NULL
);

-- Categories in the order the program shows them; swmask: SW-byte bits of which at least one must be
-- set for the category to count as supported (0 = always).
CREATE TABLE categories (
    categoryid INT NOT NULL PRIMARY KEY,
    name NVARCHAR(50) NOT NULL,
    sortorder INT NOT NULL,
    swmask INT NOT NULL DEFAULT 0
);

CREATE TABLE categorytranslations (
    categoryid INT NOT NULL,
    languagesid INT NOT NULL,
    translation NVARCHAR(50) NOT NULL,
    PRIMARY KEY (categoryid, languagesid)
);

-- One row per attribute (a setting at a meter address) of a meter family and core HW option.
-- bitmask: 0 = "Enabled" whenever read, -1 = whole value as a decimal number, else a bit test.
-- hwbyte: when set, the attribute is supported only when HW-bytes hex characters 2-3 equal it.
CREATE TABLE attributes (
    id INT NOT NULL PRIMARY KEY,
    attributeid INT NOT NULL,
    meterfamilyid INT NOT NULL,
    coreoptionid INT NOT NULL,
    categoryid INT NOT NULL,
    name NVARCHAR(100) NOT NULL,
    alias NVARCHAR(100) NOT NULL,
    defaultvalue NVARCHAR(50) NOT NULL,
    defaultframvalue VARCHAR(64) NOT NULL,
    address VARCHAR(8) NOT NULL,
    length INT NOT NULL,
    bitmask BIGINT NOT NULL,
    minvalue BIGINT NOT NULL,
    maxvalue BIGINT NOT NULL,
    minvalueconfig BIGINT NOT NULL,
    maxvalueconfig BIGINT NOT NULL,
    readatsignon BIT NOT NULL,
    showintooltip BIT NOT NULL,
    configonly BIT NOT NULL,
    swapbytes BIT NOT NULL,
    invertbitmask BIT NOT NULL,
    configuredata BIT NOT NULL,
    minorhwoption VARCHAR(1) NOT NULL DEFAULT '',
    hwbyte VARCHAR(4) NULL
);

CREATE TABLE miscattributes (
    id INT NOT NULL PRIMARY KEY,
    attributeid INT NOT NULL,
    meterfamilyid INT NOT NULL,
    coreoptionid INT NOT NULL,
    name NVARCHAR(100) NOT NULL,
    defaultvalue NVARCHAR(50) NOT NULL,
    defaultframvalue VARCHAR(64) NOT NULL,
    address VARCHAR(8) NOT NULL,
    length INT NOT NULL,
    bitmask BIGINT NOT NULL,
    minvalue BIGINT NOT NULL,
    maxvalue BIGINT NOT NULL,
    readatsignon BIT NOT NULL,
    swapbytes BIT NOT NULL,
    invertbitmask BIT NOT NULL,
    configuredata BIT NOT NULL,
    minorhwoptionid INT NULL,                    -- NULL = applies to all hardware
    minorhwoption VARCHAR(1) NULL
);

CREATE TABLE miscoptions (
    coreoptionid INT NOT NULL,
    categoryname NVARCHAR(50) NOT NULL,
    optionname NVARCHAR(100) NOT NULL
);

-- Energy-register descriptions by channel code; swmask as for categories.
CREATE TABLE erchannels (
    channelcode INT NOT NULL,
    swmask INT NOT NULL,
    description NVARCHAR(100) NOT NULL
);

-- erchannel 0 = shown whatever channels are configured.
CREATE TABLE displaymsgs (
    coreoptionid INT NOT NULL,
    meterfamilyid INT NOT NULL,
    displaycode VARCHAR(10) NOT NULL,
    displaymessage NVARCHAR(100) NOT NULL,
    erchannel INT NOT NULL,
    displayversion INT NOT NULL
);

CREATE TABLE legendpresets (
    legendformat INT NOT NULL,
    legendtype INT NOT NULL,
    newobis BIT NOT NULL,
    legendcode VARCHAR(20) NOT NULL,
    legendtext NVARCHAR(50) NOT NULL
);

-- ------------------------------------------------------------------------------------------------
-- Meter family 1: "SIM4", core HW option 5, an L+G-style (non-AMP) meter.
-- What the meter stand-in (stubs/meter) must answer so that this seed data fits it:
--
--   Identification reply:  /LGZ5SIM4001.B01<CR><LF>
--     short form (first 5 characters dropped)  SIM4001.B01
--     masked sign-on key stored here            SxM4x0x.B01   (characters 1, 4, 6 -> x; no "AMP" in it)
--     MeterNo = SxM4x0x, Software = -B01, Meter Design = SIM4001
--   Config bytes (GetConfigBytesAddressInfo):   RLCMeterType 0
--     HW bytes  address 0100, length 2, meter holds 05 41  -> "0541"  (@HWByte = "54")
--     SW bytes  address 0102, length 2, meter holds 00 03  -> "0003"  (@SWBytes = 3)
--   HW variant rows for ("SxM4x0x.B01", "0541"): Meter Family ID 1, Core H/W OptionId 5, Core H/W
--     Version SIM4, minor versions A and B -> Hardware "SIM4-AB" (cross reference "SIM4 twin-relay").
--   SW variant rows for ("SxM4x0x.B01", "0003"): "Maximum Demand" (SW bit 0001), "kVArh" (SW bit 0002).
--   Flag passwords (user options): admin and developer "ABCD1234" (meter access 1),
--     operator "ABCD123" (meter access 2; the code sends "ABCD1230").
--
--   Meter memory image (hex, address: bytes) and what the attributes read from it:
--     0100: 05 41        HW bytes
--     0102: 00 03        SW bytes; Config Options "Maximum Demand" mask 0001, "kVArh" mask 0002
--                        (not read at sign-on: shown Enabled from the SW variant rows)
--     0200: 1F FF        METERALR1   (ALR1  word: every ALR1_ attribute Enabled)
--     0202: 7F FF        METERALR1a  (ALR1a word: every ALR1a_ attribute Enabled)
--     0204: 08 08        METERALR2   (ALR2_ConfigureDisplays 0008 and ALR2_SetSchemeID 0800 Enabled)
--     0206: 00 00        METERALR2a
--     0208: 00 00        METERALR3       020A: 00 00  METERALR3a
--     020C: 00 00        METERALR4       020E: 00 00  METERALR4a
--     0300: 01           System Options  "Scheme ID"                              mask -1  -> 1
--     0301: 0A           System Options  "Reverse Power Level(Active Only kWh)"   mask -1  -> 10
--     0302: 01           System Options  "Calculate kVah/RMS Value"               mask 01  -> Enabled
--     0400: 01           Energy Registration "Channel CH1"  mask 0 -> Enabled, channel code 1
--     0401: 02           Energy Registration "Channel CH2"  mask 0 -> Enabled, channel code 2
--     0500: 0F           Maximum Demand "MD Period"          mask -1 -> 15
--     0501: 00           Maximum Demand "MD Sliding Window"  mask 01 -> Disabled
--     0600: 05           Displays "Display Scroll Time"      mask -1 -> 5
--     0700: 00           Daylight Saving "DISABLE_DAYLIGHT_SAVING" mask 01 -> Disabled (FRAMValue "00")
--     0701: 03           Daylight Saving "DST Start Month"   mask -1 -> 3
--     0702: 0A           Daylight Saving "DST End Month"     mask -1 -> 10
--   Security attributes ALR<n>_x / ALR<n>a_x (n = 1..4), each length 2, read at sign-on, bit masks:
--     ALR<n>  word at 0200 + 4(n-1):  _ConfigureRateSwitching 0001, _ConfigureEnergyReg 0002,
--       _CalcCheckSum 0004, _ConfigureDisplays 0008, _ConfigureMaxDemand 0010, _ConfigureCommsOpt 0020,
--       _AllowElectInterface 0040, _ConfigurePulseOutput 0080, _AllowBillingConfig 0100,
--       _SetRevEnergyThreshold 0200, _SetPowerMeasurement 0400, _SetSchemeID 0800, _AllowDSTDisable 1000
--     ALR<n>a word at 0202 + 4(n-1): a_AllowLPConfig 0001, a_AllowTOU1Config 0002, a_AllowTOU2Config 0004,
--       a_AllowEmergencyTOUConfig 0008, a_AllowEntryTableConfig 0010, a_AllowEREntryTableConfig 0020,
--       a_AllowMDEntryTableConfig 0040, a_AllowTamperEventConfig 0080, a_AllowRelayConfig 0100,
--       a_AllowDST2Season 0200, a_AllowBillingReset 0400, a_AllowTamperCounterReset 0800,
--       a_AllowLPReset 1000, a_AllowToolWriteLastConfigUserName 2000, a_Allow Enabled/Disabled MDTP 4000
--   Miscellaneous attributes (write targets; the meter must accept W1 there, and W2 at 0F04):
--     METERALR1..4a  at 0200..020E, length 2, read at sign-on, bit mask 0; FRAM values as above
--     0F00 "Meter Refresh" (writes 01)          0F01 "CALC CSUM" (writes 01)
--     0F02 "Clear Billing Log" (01)             0F03 "Reset Tamper/Event Log" (01)
--     0F04 "Reset Load Profile" (01, sent as a formatted write)   0F05 "PROGRAMMING_TAG" (01)
--     0F10 "Last Configuration Change", 8 bytes: the user name in hex, left-padded with 20s
--          (image default 20 20 20 20 20 20 20 20)
--   Any other address reads as 00.
-- ------------------------------------------------------------------------------------------------

INSERT INTO configbytes (signon, meterfamilyid, hwaddress, swaddress, hwbytelen, swbytelen, rlcmetertype) VALUES
    ('SxM4x0x.B01', 1, '0100', '0102', 2, 2, 0);

INSERT INTO hwvariants (signon, hwbytes, sortorder, meterfamilyid, coreoptionid, meterdesign, corehwversion,
                        corehwdescription, minorhwversion, minorhwdescription, nprenabled, usepaforconfig) VALUES
    ('SxM4x0x.B01', '0541', 1, 1, 5, 'SIM4001', 'SIM4', 'SIM4 single-phase meter core', 'A', 'Optical port', 0, 0),
    ('SxM4x0x.B01', '0541', 2, 1, 5, 'SIM4001', 'SIM4', 'SIM4 single-phase meter core', 'B', 'Disconnect relay', 0, 0);

INSERT INTO swvariants (signon, swbytes, sortorder, swdescription) VALUES
    ('SxM4x0x.B01', '0003', 1, 'Maximum Demand'),
    ('SxM4x0x.B01', '0003', 2, 'kVArh');

INSERT INTO crossreference (hardwarestring, crossreference) VALUES ('SIM4-AB', 'SIM4 twin-relay');

INSERT INTO categories (categoryid, name, sortorder, swmask) VALUES
    (1, 'Config Options', 1, 0),
    (2, 'System Options', 2, 0),
    (3, 'Energy Registration', 3, 0),
    (4, 'Maximum Demand', 4, 1),
    (5, 'Displays', 5, 0),
    (6, 'Security', 6, 0),
    (7, 'Daylight Saving', 7, 0);

INSERT INTO categorytranslations (categoryid, languagesid, translation) VALUES
    (1, 2, 'Konfigurationsoptionen'), (2, 2, 'Systemoptionen'), (3, 2, 'Energieregistrierung'),
    (4, 2, 'Maximalleistung'), (5, 2, 'Anzeigen'), (6, 2, 'Sicherheit'), (7, 2, 'Sommerzeit');

INSERT INTO attributes (id, attributeid, meterfamilyid, coreoptionid, categoryid, name, alias, defaultvalue, defaultframvalue,
                        address, length, bitmask, minvalue, maxvalue, minvalueconfig, maxvalueconfig,
                        readatsignon, showintooltip, configonly, swapbytes, invertbitmask, configuredata, hwbyte) VALUES
    (101, 101, 1, 5, 1, 'Maximum Demand', 'Maximum Demand', 'Disabled', '0001', '0102', 2, 1, 0, 1, 0, 1, 0, 1, 1, 0, 0, 0, NULL),
    (102, 102, 1, 5, 1, 'kVArh', 'kVArh', 'Disabled', '0002', '0102', 2, 2, 0, 1, 0, 1, 0, 1, 1, 0, 0, 0, NULL),
    (201, 201, 1, 5, 2, 'Scheme ID', 'Scheme ID', '1', '01', '0300', 1, -1, 1, 99, 0, 255, 1, 1, 0, 0, 0, 1, NULL),
    (202, 202, 1, 5, 2, 'Reverse Power Level(Active Only kWh)', 'Reverse Power Level(Active Only kWh)', '10', '0A', '0301', 1, -1, 0, 100, 0, 255, 1, 1, 0, 0, 0, 1, NULL),
    (203, 203, 1, 5, 2, 'Calculate kVah/RMS Value', 'Calculate kVah/RMS Value', 'Enabled', '01', '0302', 1, 1, 0, 1, 0, 1, 1, 1, 0, 0, 0, 1, NULL),
    (301, 301, 1, 5, 3, 'Channel CH1', 'Energy Channel CH1', 'Enabled', '01', '0400', 1, 0, 0, 255, 0, 255, 1, 1, 0, 0, 0, 1, NULL),
    (302, 302, 1, 5, 3, 'Channel CH2', 'Energy Channel CH2', 'Enabled', '02', '0401', 1, 0, 0, 255, 0, 255, 1, 1, 0, 0, 0, 1, NULL),
    (401, 401, 1, 5, 4, 'MD Period', 'MD Period', '15', '0F', '0500', 1, -1, 1, 60, 1, 60, 1, 1, 0, 0, 0, 1, NULL),
    (402, 402, 1, 5, 4, 'MD Sliding Window', 'MD Sliding Window', 'Disabled', '00', '0501', 1, 1, 0, 1, 0, 1, 1, 1, 0, 0, 0, 1, NULL),
    (501, 501, 1, 5, 5, 'Display Scroll Time', 'Display Scroll Time', '5', '05', '0600', 1, -1, 1, 30, 1, 60, 1, 1, 0, 0, 0, 1, NULL),
    (502, 502, 1, 5, 5, 'Backlight Timeout', 'Backlight Timeout', '30', '1E', '0601', 1, -1, 0, 255, 0, 255, 1, 1, 0, 0, 0, 1, '99'),
    (701, 701, 1, 5, 7, 'DISABLE_DAYLIGHT_SAVING', 'Disable Daylight Saving', 'Disabled', '00', '0700', 1, 1, 0, 1, 0, 1, 1, 1, 0, 0, 0, 1, NULL),
    (702, 702, 1, 5, 7, 'DST Start Month', 'DST Start Month', '3', '03', '0701', 1, -1, 1, 12, 1, 12, 1, 1, 0, 0, 0, 1, NULL),
    (703, 703, 1, 5, 7, 'DST End Month', 'DST End Month', '10', '0A', '0702', 1, -1, 1, 12, 1, 12, 1, 1, 0, 0, 0, 1, NULL);

-- Security: ALR<n>... for n = 1..4, read from the ALR words (see the meter block above).
WITH lv(n) AS (VALUES (1), (2), (3), (4)),
     bits(k, suffix, word, mask) AS (VALUES
        (1, '_ConfigureRateSwitching', 0, 1), (2, '_ConfigureEnergyReg', 0, 2), (3, '_CalcCheckSum', 0, 4),
        (4, '_ConfigureDisplays', 0, 8), (5, '_ConfigureMaxDemand', 0, 16), (6, '_ConfigureCommsOpt', 0, 32),
        (7, '_AllowElectInterface', 0, 64), (8, '_ConfigurePulseOutput', 0, 128), (9, '_AllowBillingConfig', 0, 256),
        (10, '_SetRevEnergyThreshold', 0, 512), (11, '_SetPowerMeasurement', 0, 1024), (12, '_SetSchemeID', 0, 2048),
        (13, '_AllowDSTDisable', 0, 4096),
        (21, 'a_AllowLPConfig', 1, 1), (22, 'a_AllowTOU1Config', 1, 2), (23, 'a_AllowTOU2Config', 1, 4),
        (24, 'a_AllowEmergencyTOUConfig', 1, 8), (25, 'a_AllowEntryTableConfig', 1, 16),
        (26, 'a_AllowEREntryTableConfig', 1, 32), (27, 'a_AllowMDEntryTableConfig', 1, 64),
        (28, 'a_AllowTamperEventConfig', 1, 128), (29, 'a_AllowRelayConfig', 1, 256), (30, 'a_AllowDST2Season', 1, 512),
        (31, 'a_AllowBillingReset', 1, 1024), (32, 'a_AllowTamperCounterReset', 1, 2048), (33, 'a_AllowLPReset', 1, 4096),
        (34, 'a_AllowToolWriteLastConfigUserName', 1, 8192), (35, 'a_Allow Enabled/Disabled MDTP', 1, 16384))
INSERT INTO attributes (id, attributeid, meterfamilyid, coreoptionid, categoryid, name, alias, defaultvalue, defaultframvalue,
                        address, length, bitmask, minvalue, maxvalue, minvalueconfig, maxvalueconfig,
                        readatsignon, showintooltip, configonly, swapbytes, invertbitmask, configuredata, hwbyte)
    SELECT 1000 + n * 100 + k, 1000 + n * 100 + k, 1, 5, 6, 'ALR' || n || suffix, 'ALR' || n || suffix, 'Disabled', '0000',
           printf('%04X', 512 + (n - 1) * 4 + word * 2), 2, mask, 0, 1, 0, 1, 1, 1, 0, 0, 0, 0, NULL
    FROM lv, bits;

INSERT INTO miscattributes (id, attributeid, meterfamilyid, coreoptionid, name, defaultvalue, defaultframvalue, address, length,
                            bitmask, minvalue, maxvalue, readatsignon, swapbytes, invertbitmask, configuredata) VALUES
    (801, 801, 1, 5, 'METERALR1', 'Enabled', '1FFF', '0200', 2, 0, 0, 65535, 1, 0, 0, 0),
    (802, 802, 1, 5, 'METERALR1a', 'Enabled', '7FFF', '0202', 2, 0, 0, 65535, 1, 0, 0, 0),
    (803, 803, 1, 5, 'METERALR2', 'Enabled', '0808', '0204', 2, 0, 0, 65535, 1, 0, 0, 0),
    (804, 804, 1, 5, 'METERALR2a', 'Enabled', '0000', '0206', 2, 0, 0, 65535, 1, 0, 0, 0),
    (805, 805, 1, 5, 'METERALR3', 'Enabled', '0000', '0208', 2, 0, 0, 65535, 1, 0, 0, 0),
    (806, 806, 1, 5, 'METERALR3a', 'Enabled', '0000', '020A', 2, 0, 0, 65535, 1, 0, 0, 0),
    (807, 807, 1, 5, 'METERALR4', 'Enabled', '0000', '020C', 2, 0, 0, 65535, 1, 0, 0, 0),
    (808, 808, 1, 5, 'METERALR4a', 'Enabled', '0000', '020E', 2, 0, 0, 65535, 1, 0, 0, 0),
    (811, 811, 1, 5, 'Meter Refresh', '', '01', '0F00', 1, -1, 0, 255, 0, 0, 0, 1),
    (812, 812, 1, 5, 'CALC CSUM', '', '01', '0F01', 1, -1, 0, 255, 0, 0, 0, 1),
    (813, 813, 1, 5, 'Clear Billing Log', '', '01', '0F02', 1, -1, 0, 255, 0, 0, 0, 1),
    (814, 814, 1, 5, 'Reset Tamper/Event Log', '00', '01', '0F03', 1, -1, 0, 255, 0, 0, 0, 1),
    (815, 815, 1, 5, 'Reset Load Profile', '00', '01', '0F04', 1, -1, 0, 255, 0, 0, 0, 1),
    (816, 816, 1, 5, 'PROGRAMMING_TAG', 'Disabled', '01', '0F05', 1, -1, 0, 255, 0, 0, 0, 1),
    (817, 817, 1, 5, 'Last Configuration Change', '', '2020202020202020', '0F10', 8, -1, 0, 0, 0, 0, 0, 1);

INSERT INTO miscoptions (coreoptionid, categoryname, optionname) VALUES
    (5, 'Maximum Demand', 'Sliding Window'),
    (5, 'Displays', 'Auto Scroll');

INSERT INTO erchannels (channelcode, swmask, description) VALUES
    (1, 0, 'Active Energy Import (kWh)'),
    (2, 0, 'Active Energy Export (kWh)'),
    (3, 2, 'Reactive Energy Import (kVArh)');

INSERT INTO displaymsgs (coreoptionid, meterfamilyid, displaycode, displaymessage, erchannel, displayversion) VALUES
    (5, 1, 'C001', 'Active Energy Import', 1, 1),
    (5, 1, 'C002', 'Active Energy Export', 2, 1),
    (5, 1, 'C099', 'Date and Time', 0, 1);

INSERT INTO legendpresets (legendformat, legendtype, newobis, legendcode, legendtext) VALUES
    (1, 1, 0, '1.8.0', 'Active Import Total'),
    (1, 1, 1, '1.8.0.255', 'Active Import Total'),
    (1, 2, 0, '2.8.0', 'Active Export Total'),
    (1, 2, 1, '2.8.0.255', 'Active Export Total');

-- ================================================================================================
-- Logs
-- ================================================================================================

CREATE TABLE loginlog (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    username NVARCHAR(50) NOT NULL,
    logintime DATETIME NOT NULL
);

CREATE TABLE logdata (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    objectname VARCHAR(50) NOT NULL,
    logtext VARCHAR(500) NOT NULL,
    logtype SMALLINT NOT NULL,
    username NVARCHAR(50) NOT NULL,
    logtime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

INSERT INTO loginlog (username, logintime) VALUES ('admin', '2024-01-01 09:00:00');
GO

-- ================================================================================================
-- Procedures: users
-- ================================================================================================

-- No row = unknown user.
CREATE PROCEDURE ValidateUser @username NVARCHAR(50)
AS
SELECT u.username AS username, u.password AS password, u.userlevelid AS [user level id],
       a.meteraccessdesc AS MeterAccessDesc
FROM users u JOIN accesslevels a ON a.accesslevelid = u.accesslevelid
WHERE u.username = @username
GO

-- MeterAccessDesc must be the 5th column (the user import reads it by ordinal 4). The developer user
-- is listed only for the developer.
CREATE PROCEDURE getusers @Developer BIT
AS
SELECT u.username AS username, u.password AS password, l.levelname AS levelname, u.creationdate AS creationdate,
       a.meteraccessdesc AS MeterAccessDesc
FROM users u
JOIN userlevels l ON l.userlevelid = u.userlevelid
JOIN accesslevels a ON a.accesslevelid = u.accesslevelid
WHERE lower(u.username) <> 'developer' OR @Developer = 1
ORDER BY u.username
GO

-- Ordered so that position + 1 = level id; Omnipotence (99) comes last, for the developer only.
CREATE PROCEDURE getuserlevels @Developer BIT
AS
SELECT userlevelid AS [user level id], levelname AS [level name]
FROM userlevels
WHERE userlevelid <> 99 OR @Developer = 1
ORDER BY userlevelid
GO

-- @UserLevel is the caller's own meter access level (1-4). Admin and developer may assign every level,
-- others their own and the ones below it (higher digits).
CREATE PROCEDURE getuseraccesslevels @UserLevel INT, @Admin BIT
AS
SELECT accesslevelid AS MeterAccessLevelID, meteraccessdesc AS MeterAccessDesc
FROM accesslevels
WHERE @Admin = 1 OR accesslevelid >= @UserLevel
ORDER BY accesslevelid
GO

-- New and existing users alike (insert or update by user name); a new user gets default options and
-- window positions.
CREATE PROCEDURE UpdateUsers @Username NVARCHAR(50), @UserlevelID INT, @Password NVARCHAR(25), @UserAccessLevel SMALLINT
AS
INSERT INTO users (username, password, userlevelid, accesslevelid)
    VALUES (@Username, @Password, @UserlevelID, @UserAccessLevel)
    ON CONFLICT (username) DO UPDATE SET password = excluded.password, userlevelid = excluded.userlevelid,
                                         accesslevelid = excluded.accesslevelid;
INSERT OR IGNORE INTO useroptions (username) VALUES (@Username);
INSERT OR IGNORE INTO formvalues (username) VALUES (@Username)
GO

CREATE PROCEDURE DeleteUser @Username NVARCHAR(50)
AS
DELETE FROM useroptions WHERE username = @Username;
DELETE FROM formvalues WHERE username = @Username;
DELETE FROM users WHERE username = @Username
GO

-- ================================================================================================
-- Procedures: options and window positions
-- ================================================================================================

CREATE PROCEDURE GetUserOptions @Username NVARCHAR(50)
AS
SELECT alwaysontop AS [Always On Top], infotips AS InfoTips, infotipstyle AS [Infotip Style],
       infotipforecolour AS [Infotip Fore Colour], infotipbackcolour AS [Infotip Back Colour],
       commport AS [COMM Port], baudrate AS [Baud Rate], flagpassword AS [Flag Password],
       signondelay AS [Sign On Delay], usetopleftanchoring AS [Use Top Left Anchoring],
       dateformat AS [Date Format], timeformat AS [Time Format], stickywindowposition AS [Sticky Window Position]
FROM useroptions
WHERE username = @Username
GO

CREATE PROCEDURE UpdateUserOptions @Username NVARCHAR(50), @AlwaysOnTop BIT, @InfoTips BIT, @InfotipStyle SMALLINT, @InfotipForeColour BIGINT, @InfotipBackColour BIGINT, @COMMPort INT, @BaudRate INT, @FlagPassword VARCHAR(8), @SignONDelay INT, @UseTopLeftAnchoring BIT, @DateFormat VARCHAR(15), @TimeFormat VARCHAR(15), @StickyWindowPosition BIT
AS
INSERT INTO useroptions (username, alwaysontop, infotips, infotipstyle, infotipforecolour, infotipbackcolour, commport,
                         baudrate, flagpassword, signondelay, usetopleftanchoring, dateformat, timeformat, stickywindowposition)
    VALUES (@Username, @AlwaysOnTop, @InfoTips, @InfotipStyle, @InfotipForeColour, @InfotipBackColour, @COMMPort,
            @BaudRate, @FlagPassword, @SignONDelay, @UseTopLeftAnchoring, @DateFormat, @TimeFormat, @StickyWindowPosition)
    ON CONFLICT (username) DO UPDATE SET
        alwaysontop = excluded.alwaysontop, infotips = excluded.infotips, infotipstyle = excluded.infotipstyle,
        infotipforecolour = excluded.infotipforecolour, infotipbackcolour = excluded.infotipbackcolour,
        commport = excluded.commport, baudrate = excluded.baudrate, flagpassword = excluded.flagpassword,
        signondelay = excluded.signondelay, usetopleftanchoring = excluded.usetopleftanchoring,
        dateformat = excluded.dateformat, timeformat = excluded.timeformat,
        stickywindowposition = excluded.stickywindowposition
GO

CREATE PROCEDURE GetFormValues @Username NVARCHAR(50)
AS
SELECT mainleft AS [main left], maintop AS [main top], ioleft AS [io left], iotop AS [io top],
       objectleft AS [object left], objecttop AS [object top], cbmpath AS [cbm path], mucpath AS [muc path],
       recentfiles AS [Recent Files]
FROM formvalues
WHERE username = @Username
GO

CREATE PROCEDURE UpdateFormValues @Username NVARCHAR(50), @MainTop INT, @MainLeft INT, @IoTop INT, @IoLeft INT, @ObjectTop INT, @ObjectLeft INT, @CbmPath VARCHAR(255), @MucPath VARCHAR(255), @RecentFiles VARCHAR(1024)
AS
INSERT INTO formvalues (username, maintop, mainleft, iotop, ioleft, objecttop, objectleft, cbmpath, mucpath, recentfiles)
    VALUES (@Username, @MainTop, @MainLeft, @IoTop, @IoLeft, @ObjectTop, @ObjectLeft, @CbmPath, @MucPath, @RecentFiles)
    ON CONFLICT (username) DO UPDATE SET
        maintop = excluded.maintop, mainleft = excluded.mainleft, iotop = excluded.iotop, ioleft = excluded.ioleft,
        objecttop = excluded.objecttop, objectleft = excluded.objectleft, cbmpath = excluded.cbmpath,
        mucpath = excluded.mucpath, recentfiles = excluded.recentfiles
GO

-- ================================================================================================
-- Procedures: languages and texts
-- ================================================================================================

CREATE PROCEDURE GetLanguages
AS
SELECT languagesid AS LanguagesID, locale AS Locale, language AS Language
FROM languages
ORDER BY languagesid
GO

CREATE PROCEDURE GetUserLanguage @Username NVARCHAR(50)
AS
SELECT l.languagesid AS LanguagesID, l.locale AS Locale, l.language AS Language
FROM users u JOIN languages l ON l.languagesid = u.languagesid
WHERE u.username = @Username
GO

-- An unknown language id changes nothing.
CREATE PROCEDURE UpdateUserLanguage @Username NVARCHAR(50), @LanguagesID INT
AS
UPDATE users SET languagesid = @LanguagesID
WHERE username = @Username AND EXISTS (SELECT 1 FROM languages WHERE languagesid = @LanguagesID)
GO

-- Every text of one screen (or message object) in one locale.
CREATE PROCEDURE GetPageLanguageText @ObjName VARCHAR(50), @Locale VARCHAR(10)
AS
SELECT t.identifierid AS IdentifierID, t.displaytext AS DisplayText
FROM languagetext t JOIN languages l ON l.languagesid = t.languagesid
WHERE t.objname = @ObjName AND l.locale = @Locale
ORDER BY t.identifierid
GO

CREATE PROCEDURE GetItemLanguageText @ObjName VARCHAR(100), @Locale VARCHAR(10), @IdentifierID VARCHAR(50)
AS
SELECT t.identifierid AS IdentifierID, t.displaytext AS DisplayText
FROM languagetext t JOIN languages l ON l.languagesid = t.languagesid
WHERE t.objname = @ObjName AND t.identifierid = @IdentifierID AND l.locale = @Locale
GO

-- The text in @Locale of the item whose English (en-GB) text is @DisplayText (sent lower-cased).
CREATE PROCEDURE GetAttribItemLanguageText @ObjName VARCHAR(50), @Locale VARCHAR(10), @DisplayText VARCHAR(250)
AS
SELECT t.identifierid AS IdentifierID, t.displaytext AS DisplayText
FROM languagetext e
JOIN languages le ON le.languagesid = e.languagesid AND le.locale = 'en-GB'
JOIN languagetext t ON t.objname = e.objname AND t.identifierid = e.identifierid
JOIN languages l ON l.languagesid = t.languagesid
WHERE e.objname = @ObjName AND lower(e.displaytext) = lower(@DisplayText) AND l.locale = @Locale
GO

-- Insert or replace one text.
CREATE PROCEDURE UpdateLanguages @objname NVARCHAR(100), @IdentifierID NVARCHAR(50), @Languagesid INT, @DisplayText NVARCHAR(250)
AS
INSERT INTO languagetext (objname, identifierid, languagesid, displaytext)
    VALUES (@objname, @IdentifierID, @Languagesid, @DisplayText)
    ON CONFLICT (objname, identifierid, languagesid) DO UPDATE SET displaytext = excluded.displaytext
GO

-- Category names (EngCatName, as GetAttributes names them) and their translation in @Locale.
CREATE PROCEDURE GetCategoryLangTranslations @Locale VARCHAR(10)
AS
SELECT c.name AS EngCatName, t.translation AS Translation
FROM categorytranslations t
JOIN categories c ON c.categoryid = t.categoryid
JOIN languages l ON l.languagesid = t.languagesid
WHERE l.locale = @Locale
ORDER BY c.sortorder
GO

-- The caller sends only the language part of the locale (@Locale is 2 characters wide, e.g. "DE"), so
-- the locale is matched on its beginning.
CREATE PROCEDURE GetAttributeTranslation @Locale VARCHAR(10), @Attribute VARCHAR(50)
AS
SELECT DISTINCT a.name AS Attribute, t.displaytext AS Translation
FROM attributes a
JOIN languagetext t ON t.objname = 'attItems' AND t.identifierid = CAST(a.attributeid AS TEXT)
JOIN languages l ON l.languagesid = t.languagesid
WHERE a.name = @Attribute AND upper(substr(l.locale, 1, length(@Locale))) = upper(@Locale)
GO

-- ================================================================================================
-- Procedures: meter definitions
-- ================================================================================================

-- No row = unknown sign-on.
CREATE PROCEDURE GetConfigBytesAddress @SignOn VARCHAR(25)
AS
SELECT hwaddress AS [HW Bytes Address], swaddress AS [SW Bytes Address]
FROM configbytes
WHERE signon = @SignOn
GO

CREATE PROCEDURE GetConfigBytesAddressInfo @SignOn VARCHAR(25)
AS
SELECT hwaddress AS [HW Bytes Address], swaddress AS [SW Bytes Address], rlcmetertype AS RLCMeterType,
       hwbytelen AS HWByteLen, swbytelen AS SWByteLen
FROM configbytes
WHERE signon = @SignOn
GO

-- One row per minor HW variant; no row = meter configuration not supported.
CREATE PROCEDURE MeterOptionsGetMeterHWVariantsBytes @SignOn VARCHAR(25), @FRAMHWBytes VARCHAR(20)
AS
SELECT meterfamilyid AS [Meter Family ID], coreoptionid AS [Core H/W OptionId], meterdesign AS [Meter Design],
       corehwversion AS [Core H/W Version], corehwdescription AS [Core H/W Description], nprenabled AS NPREnabled,
       usepaforconfig AS [Use PA For Config], minorhwversion AS [Minor H/W Version],
       minorhwdescription AS [Minor H/W Description]
FROM hwvariants
WHERE signon = @SignOn AND hwbytes = @FRAMHWBytes
ORDER BY sortorder
GO

CREATE PROCEDURE MeterOptionsGetMeterSWVariantsBytes @SignOn VARCHAR(25), @FRAMSWBytes VARCHAR(20)
AS
SELECT swdescription AS [S/W Description]
FROM swvariants
WHERE signon = @SignOn AND swbytes = @FRAMSWBytes
ORDER BY sortorder
GO

CREATE PROCEDURE GetCrossReference @HardwareString VARCHAR(500)
AS
SELECT crossreference AS CrossReference
FROM crossreference
WHERE hardwarestring = @HardwareString
GO

-- One row per attribute, categories in display order, attributes by address (equal addresses adjacent).
-- @Config, @MeterBrand and @HWFRAMBytes are accepted; config-only attributes are marked, not filtered.
CREATE PROCEDURE GetAttributes @CoreMeterId INT, @MeterFamilyID INT, @HWByte VARCHAR(4), @SWBytes INT, @Config SMALLINT, @MeterBrand SMALLINT, @HWFRAMBytes NVARCHAR(20)
AS
SELECT c.name AS [Category Name],
       CASE WHEN a.hwbyte IS NULL OR a.hwbyte = @HWByte THEN 1 ELSE 0 END AS [Supported Under Current HW],
       CASE WHEN c.swmask = 0 OR (@SWBytes & c.swmask) <> 0 THEN 1 ELSE 0 END AS [Supported Under Current SW],
       a.name AS [Attribute], a.defaultvalue AS [Default Value], a.minorhwoption AS [Minor HW Option],
       a.minvalueconfig AS [Min Value Config], a.maxvalueconfig AS [Max Value Config],
       a.minvalue AS [Min Value], a.maxvalue AS [Max Value], a.defaultframvalue AS [Default FRAM Value],
       a.address AS [Address], a.length AS [Length], a.bitmask AS [Bit Mask], a.readatsignon AS [Read At Sign On],
       a.id AS [ID], a.alias AS [Alias], a.showintooltip AS [Show In Tooltip], a.configonly AS [Config Only],
       a.swapbytes AS [Swap Bytes], a.invertbitmask AS [InvertBitMask], a.configuredata AS [ConfigureData],
       a.attributeid AS [Attribute ID]
FROM attributes a JOIN categories c ON c.categoryid = a.categoryid
WHERE a.coreoptionid = @CoreMeterId AND a.meterfamilyid = @MeterFamilyID
ORDER BY c.sortorder, a.address, a.id
GO

CREATE PROCEDURE GetMiscAttributes @CoreHWOptionId INT, @MeterFamilyID INT
AS
SELECT minorhwoptionid AS [Minor HW Option ID], minorhwoption AS [Minor HW Option], name AS [Attribute],
       defaultvalue AS [Default Value], defaultframvalue AS [Default FRAM Value], address AS [Address],
       length AS [Length], bitmask AS [Bit Mask], minvalue AS [Min Value], maxvalue AS [Max Value],
       readatsignon AS [Read At Sign On], swapbytes AS [Swap Bytes], invertbitmask AS [InvertBitMask],
       configuredata AS [ConfigureData], attributeid AS [Attribute ID]
FROM miscattributes
WHERE coreoptionid = @CoreHWOptionId AND meterfamilyid = @MeterFamilyID
ORDER BY address, id
GO

CREATE PROCEDURE GetMiscOptions @CoreHWOptionId INT
AS
SELECT categoryname AS [Category Name], optionname AS [Option Name]
FROM miscoptions
WHERE coreoptionid = @CoreHWOptionId
GO

CREATE PROCEDURE GetERRegDescriptions @SWBytes BIGINT, @ERChannel INT
AS
SELECT description AS Description
FROM erchannels
WHERE channelcode = @ERChannel AND (swmask = 0 OR (@SWBytes & swmask) <> 0)
GO

-- Display messages of a meter; with @RetrieveAll = 0 only those of the configured energy channels
-- (and the channel-independent ones).
CREATE PROCEDURE GetDisplayMgsV2 @CoreMeterId INT, @MeterFamilyID INT, @SWBytes BIGINT, @HWBytes BIGINT, @ErBytes BIGINT, @RetrieveAll BIT, @RateSel SMALLINT, @ERChannel1 INT, @ERChannel2 INT, @ERChannel3 INT, @ERChannel4 INT, @ERChannel5 INT, @ERChannel6 INT, @ERChannel7 INT, @ERChannel8 INT, @ERChannel9 INT, @ERChannel10 INT, @DisplayVersion INT
AS
SELECT displaycode AS [Display Code], displaymessage AS [Display Message]
FROM displaymsgs
WHERE coreoptionid = @CoreMeterId AND meterfamilyid = @MeterFamilyID AND displayversion = @DisplayVersion
  AND (@RetrieveAll = 1 OR erchannel = 0 OR erchannel IN (@ERChannel1, @ERChannel2, @ERChannel3, @ERChannel4,
       @ERChannel5, @ERChannel6, @ERChannel7, @ERChannel8, @ERChannel9, @ERChannel10))
ORDER BY displaycode
GO

CREATE PROCEDURE GetLegendPresets @LegendFormat INT, @LegendType INT, @NewOBISLegend BIT
AS
SELECT legendcode AS [Legend Code], legendtext AS [Legend Text]
FROM legendpresets
WHERE legendformat = @LegendFormat AND legendtype = @LegendType AND newobis = @NewOBISLegend
GO

-- Each meter access level with the misc attribute holding its ALR word.
CREATE PROCEDURE GetAccessLevelsAttributes
AS
SELECT accesslevelid AS MeterAccessLevelID, meteraccessdesc AS MeterAccessDesc, 'METERALR' || accesslevelid AS [Attribute]
FROM accesslevels
ORDER BY accesslevelid
GO

CREATE PROCEDURE GetMeterList
AS
SELECT DISTINCT meterfamilyid AS [Meter Family ID], meterdesign AS [Meter Design], signon AS [Sign On],
       corehwdescription AS [Core H/W Description]
FROM hwvariants
ORDER BY meterfamilyid, meterdesign
GO

-- ================================================================================================
-- Procedures: logs
-- ================================================================================================

CREATE PROCEDURE AddLogData @ObjectName VARCHAR(50), @LogText VARCHAR(500), @LogType SMALLINT, @UserName NVARCHAR(50)
AS
INSERT INTO logdata (objectname, logtext, logtype, username) VALUES (@ObjectName, @LogText, @LogType, @UserName)
GO

CREATE PROCEDURE UpdateLoginLog @UserName NVARCHAR(50), @logintime DATETIME
AS
INSERT INTO loginlog (username, logintime) VALUES (@UserName, @logintime)
GO

-- Newest first.
CREATE PROCEDURE GetLoginLog
AS
SELECT username AS UserName, logintime AS LoginTime
FROM loginlog
ORDER BY logintime DESC, id DESC
GO
