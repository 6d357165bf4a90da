-- LorleNo database (SQL Server T-SQL). The SQL Server stand-in in stubs/SqlServer builds its
-- SQLite file from this script when the file is missing.
-- Relations go by name (room name, username = e-mail address), not by ID.

-- Users. Column order matters: pages read SELECT [Utenti].* rows by position (1 = Username).
CREATE TABLE [Utenti] (
    [IDUtente] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Username] nvarchar(100) NOT NULL,
    [Password] nvarchar(100) NOT NULL, -- in the form of LorleNoClassLibrary.HashPassword (66 characters)
    [Nome] nvarchar(50) NOT NULL,
    [Cognome] nvarchar(50) NOT NULL,
    [Telefono] nvarchar(20) NOT NULL,
    [Cellulare] nvarchar(20) NOT NULL,
    [Azienda] nvarchar(100) NOT NULL,
    [RuoloAzienda] nvarchar(100) NOT NULL,
    [Note] nvarchar(1000) NOT NULL,
    [UltimoInserimentoPassword] datetime NULL,
    [Attivo] bit NOT NULL DEFAULT 1
);

-- Who is in which room, with which role (AdministratorApplication, AdministratorRoom, User).
CREATE TABLE [UtentiStanze] (
    [UsernameUtente] nvarchar(100) NOT NULL,
    [Stanza] nvarchar(100) NOT NULL,
    [RuoloLorleNo] nvarchar(50) NOT NULL,
    [AbilitatoInserimentoEventi] bit NOT NULL DEFAULT 0,
    [AbilitatoInserimentoNews] bit NOT NULL DEFAULT 0,
    [AbilitatoInserimentoDocumenti] bit NOT NULL DEFAULT 0,
    [Attivo] bit NOT NULL DEFAULT 1
);

-- Rooms.
CREATE TABLE [Stanze] (
    [IDStanza] numeric(18,0) IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NomeStanza] nvarchar(100) NOT NULL,
    [DescrizioneStanza] nvarchar(1000) NOT NULL DEFAULT '',
    [MessaggioBenvenutoStanza] nvarchar(1000) NOT NULL DEFAULT '',
    [UsernameResponsabileStanza] nvarchar(100) NULL
);

-- Welcome message per role.
CREATE TABLE [Ruoli] (
    [RuoloLorleNo] nvarchar(50) NOT NULL PRIMARY KEY,
    [MessaggioBenvenuto] nvarchar(1000) NULL
);

-- News (Attiva = 0 once deleted).
CREATE TABLE [News] (
    [IDNews] numeric(18,0) IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Autore] nvarchar(100) NOT NULL,
    [Titolo] nvarchar(200) NOT NULL,
    [SottoTitolo] nvarchar(200) NOT NULL,
    [Notizia] nvarchar(max) NOT NULL,
    [DataInserimento] datetime NOT NULL,
    [LinkImmagine] nvarchar(300) NOT NULL,
    [Stanza] nvarchar(100) NULL,
    [AreaPubblica] bit NOT NULL DEFAULT 0,
    [AreaIntranet] bit NOT NULL DEFAULT 0,
    [MailingListStanza] bit NOT NULL DEFAULT 0,
    [MailingListPubblica] bit NOT NULL DEFAULT 0,
    [MailingListIntranet] bit NOT NULL DEFAULT 0,
    [Attiva] bit NOT NULL DEFAULT 1
);

-- Calendar events (EventoPubblico is 'Pubblico' or 'Privato'; DataEvento at midnight).
CREATE TABLE [Eventi] (
    [IDEvento] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TitoloEvento] nvarchar(200) NOT NULL,
    [DescrizioneEvento] nvarchar(1000) NOT NULL,
    [EventoPubblico] nvarchar(10) NOT NULL,
    [RuoloLorleNo] nvarchar(50) NOT NULL,
    [Stanza] nvarchar(100) NOT NULL,
    [DataEvento] datetime NOT NULL,
    [OraInizioEvento] nvarchar(10) NOT NULL,
    [OraFineEvento] nvarchar(10) NOT NULL
);

-- Current documents (the URL columns hold file paths).
CREATE TABLE [Documenti] (
    [ID_Documento] numeric(18,0) IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NomeDocumento] nvarchar(200) NOT NULL,
    [NomeDocumentoOriginale] nvarchar(200) NOT NULL,
    [EstensioneFileDocumento] nvarchar(10) NOT NULL,
    [NoteDocumento] nvarchar(2000) NULL,
    [StanzaRelativaAlDocumento] nvarchar(100) NOT NULL,
    [URLDocumentiAttiviLorleNo] nvarchar(400) NULL,
    [URLArchivioDocumentiLorleNo] nvarchar(400) NULL,
    [UsernameCreatoreDocumento] nvarchar(100) NOT NULL,
    [IPAddressCreatoreDocumento] nvarchar(50) NULL,
    [DataCreazione] datetime NOT NULL,
    [UsernameUltimoRevisore] nvarchar(100) NULL,
    [IPAddressUltimoRevisore] nvarchar(50) NULL,
    [DataUltimaModifica] datetime NULL
);

-- Archived versions of the documents.
CREATE TABLE [ArchivioDocumenti] (
    [ID_Documento] numeric(18,0) IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NomeDocumentoArchiviato] nvarchar(220) NOT NULL,
    [NomeDocumentoOriginale] nvarchar(200) NOT NULL,
    [EstensioneFileDocumento] nvarchar(10) NOT NULL,
    [StanzaRelativaAlDocumento] nvarchar(100) NOT NULL,
    [URLDocumentiAttiviLorleNo] nvarchar(400) NOT NULL,
    [URLArchivioDocumentiLorleNo] nvarchar(400) NOT NULL,
    [UsernameCreatoreDocumento] nvarchar(100) NOT NULL,
    [IPAddressCreatoreDocumento] nvarchar(50) NULL,
    [DataCreazione] datetime NOT NULL
);

-- Log of logins and logouts.
CREATE TABLE [LoginUtenti] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UtenteOnLine] nvarchar(100) NULL,
    [UtenteOffLine] nvarchar(100) NULL,
    [Login] datetime NULL,
    [Logout] datetime NULL
);

-- Mailing-list subscriptions (MailingListStanza is the room name, NULL for the public list).
CREATE TABLE [UtentiMailingList] (
    [Username] nvarchar(100) NOT NULL,
    [MailingListStanza] nvarchar(100) NULL,
    [ListaPubblica] bit NOT NULL DEFAULT 0,
    [Attivo] bit NOT NULL DEFAULT 1
);

-- Details of the subscribers to the public mailing list.
CREATE TABLE [UtentiPublicMailingList] (
    [Username] nvarchar(100) NOT NULL,
    [Nome] nvarchar(100) NOT NULL,
    [Cognome] nvarchar(100) NOT NULL,
    [Telefono] nvarchar(20) NOT NULL,
    [Cellulare] nvarchar(20) NOT NULL,
    [Azienda] nvarchar(100) NOT NULL,
    [RuoloAzienda] nvarchar(100) NOT NULL,
    [Attivo] bit NOT NULL DEFAULT 1
);

INSERT INTO [Ruoli] ([RuoloLorleNo], [MessaggioBenvenuto]) VALUES
    (N'AdministratorApplication', N'Da qui gestisci l''intranet: crei le stanze, gli utenti e gli amministratori di stanza, e pubblichi news, eventi e documenti.'),
    (N'AdministratorRoom', N'Come amministratore di stanza gestisci gli utenti della tua stanza, le news e i documenti.'),
    (N'User', N'Nella tua stanza trovi le news, gli eventi e i documenti condivisi con i colleghi.');

-- The application administrator: username admin, password admin (stored hashed, as HashPassword does).
INSERT INTO [Utenti] ([Username], [Password], [Nome], [Cognome], [Telefono], [Cellulare], [Azienda], [RuoloAzienda], [Note], [UltimoInserimentoPassword], [Attivo])
    VALUES (N'admin', N'PBKDF2$10000$JlQ+TyU063ji6ZVyDJuACg==$++YXjA9Z/xzeWaueCh8ZJ+L0vtA=', N'Amministratore', N'Applicazione', N'', N'', N'', N'Amministratore', N'', NULL, 1);
INSERT INTO [UtentiStanze] ([UsernameUtente], [Stanza], [RuoloLorleNo], [AbilitatoInserimentoEventi], [AbilitatoInserimentoNews], [AbilitatoInserimentoDocumenti])
    VALUES (N'admin', N'', N'AdministratorApplication', 1, 1, 1);
