-- Example data: document types (3 is native-only, 1 replaces it), partners, employees, a taken id.
insert into dokumenttyp values (1, 0, 0, 10, 5, 30, 15, 7, 'Korrespondenz');
insert into dokumenttyp values (2, 0, 1, 20, 10, 60, 30, 14, 'Brief');
insert into dokumenttyp values (3, 1, 0, 5, 2, 0, 0, 0, 'Nur nativ');
insert into partner values (12345, 'Muster AG');
insert into partner values (678, 'Baugenossenschaft Sonnenhalde und Umgebung');
insert into mitarbeiter values (1, 'TG001', 'Muster', 'Hans');
insert into mitarbeiter values (2, 'TG002', 'Beispiel', 'Anna');
insert into dokument (dokumentid, aktiv) values ('KORR0000', 1);
