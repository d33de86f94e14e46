-- Tables of the edoka database, as far as KorrFehlendeEmail uses them.
create table dokument (dokumentid nvarchar(22) primary key, aktiv bit, amsdokument bit, auserstuebernahme bit,
 ausgangsarchiviert bit, bereit_zur_archivierung bit, bldossier bit, eingangsarchiviert bit, gesperrt bit,
 unvollstaendig bit, vertraulich bit, zu_retournieren bit, zustaendig_kube bit, archivierungsdatum datetime,
 erstelltam datetime, erstellungsdatum datetime, mutiertam datetime, termin datetime, anzeigestatus int,
 aufbewahrung_elektronisch int, aufbewahrung_phaysisch int, bck int, bearbeitung_nach_abschluss int,
 bearbeitungszeit_in_minuten int, coldstatus int, dokdurchkubeweitergegeben int, dokumenttypnr int, ersteller int,
 erstellerteam int, ma_ausgangsarchivierung int, ma_eingangsarchivierung int, mitarbeiternr int,
 monierung_in_tagen int, mutierer int, mutierertieam int, nrpar00 int, postzustellung int,
 status_edoka_batch_ausgang int, statusnr int, verantwortlich int, zustaendiger int,
 anredezustelladresse nvarchar(255), bedrdokumentid nvarchar(22), bemerkung nvarchar(255), bezeichnung nvarchar(255),
 colddokumentid nvarchar(22), coldfolder nvarchar(255), coldschema nvarchar(255), dokumentname nvarchar(255),
 zustelladresse nvarchar(255));
create table dokumenttyp (dokumenttypnr int primary key, nurnative bit, zu_retournieren bit,
 aufbewahrungsfrist_elektronisch int, aufbewahrungsfrist_physisch int, tage_mutation int, dbearbeitungszeit int,
 anzahl_tage int, bezeichnung nvarchar(255));
create table dokumentcoldindexwert (dokumentid nvarchar(22) primary key, aktiv bit, erstellt_am datetime,
 mutiert_am datetime, indextyp int, mandantnr int, mutierer int, bebez00 nvarchar(255), bedat00 nvarchar(50),
 begsf00 nvarchar(50), beort00 nvarchar(50), besta00 nvarchar(50), beusr00 nvarchar(50), bkpar00 nvarchar(35),
 dmsta01 nvarchar(10), navvg00 nvarchar(50), nrdoc00 nvarchar(50), nrpar00 nvarchar(9), nrsta00 nvarchar(50));
create table statushistory (statushistorynr int primary key, aktiv bit, erstellt_am datetime, mutiert_am datetime,
 mandantnr int, mutierer int, status int, verantwortlich int, dokumentid nvarchar(22));
create table partner (nrpar00 int primary key, bkpar00 nvarchar(255));
create table mitarbeiter (mitarbeiternr int primary key, tgnummer nvarchar(50), name nvarchar(255), vorname nvarchar(255));
create table key_tabelle (tabelle nvarchar(50) primary key, keyvalue int);
create table dokument_status (statusnr int identity primary key, dokumenitid nvarchar(22), status_bezeichnungnr int,
 bezeichnung nvarchar(255), reihenfolge int, folgestatus_durch_anderen_verantwortlichen bit,
 dokument_bearbeitung_moeglich bit, erledigung_ab int, dokument_ausgangsarchivierung bit,
 dokument_bearbeitung_abgeschlossen bit, aktiv bit, erstellt_am datetime, mutierer int);
create table notizen (dokumentid nvarchar(22), betreff nvarchar(255), notiz nvarchar(4000), erstellt_am datetime,
 mutiert_am datetime, aktiv bit, mutierer int, mandantnr int, ersteller int);
create table doks (dokumentid nvarchar(22) primary key, dokument image);
insert into key_tabelle (tabelle, keyvalue) values ('dokument', 0);
insert into key_tabelle (tabelle, keyvalue) values ('statushistory', 0);
