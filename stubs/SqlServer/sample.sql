-- Sample data for the SQL Server stand-in: one hotel, one customer, group invoice 2001 (invoice
-- lines of each kind and one note with lines of each kind), note 1002 and its credit note 1003.
insert into Reg values (1, 'Hotel De Linde', 'Kerkstraat 1', '9000 Gent', '', '0123.456.789');
insert into tblParams values ('COMPANY_BTW_COUNTRY', 'BE'), ('COMPANY_TEL', '+32 9 123 45 67'), ('COMPANY_FAX', ''),
  ('COMPANY_EMAIL', 'info@delinde.example'), ('COMPANY_LEGALFORM', 'BV'), ('PeppolSchemeID', ''),
  ('PeppolIdentification', ''), ('RegistrationName', 'Hotel De Linde BV');
insert into tblHotelIDs values (1, '12345678');
insert into tblBankAccounts values (1, 'BE68 5390 0754 7034', 'GKCCBEBB');
insert into tblSupplierContacts values (2001, '+32 9 123 45 00', 'billing@delinde.example');
insert into tblUBLCountries values ('BE', '9925'), ('NL', '9944');
insert into tblfacturatie (FactID, Naam, Contact, Adres, PostCode, Stad, Code10, Land, Email, BTW, VeniceID, IsVat)
  values (1, 'Acme NV', 'Jan Peeters', 'Stationsstraat 5', '2000', 'Antwerpen', 'BE', 'Belgie', 'ap@acme.example', 'BE0987.654.321', 42, 1);
insert into tblReservations values (1, 'PO-7781'), (2, 'PO-7790');

insert into tblInvoices (InvoiceID, IFactNo, IFactID, IFactDate, OGM, DueDate, BankAccountID, IsCredit)
  values (1, 2001, 1, '2026-11-30 00:00:00', '123456789012', '2026-12-30 00:00:00', 1, 0);
insert into tblArticles (InvoiceID, Name1, Price, Aantal, BTW, RekNum) values (1, 'Coffee break', 2.5, 12, 21, '700100'), (1, 'Discount', -10, 2, 21, '700100');
insert into tblHires (InvoiceID, RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW, RekNum)
  values (1, 'Projector', '2026-11-20 14:30:00', '2026-11-20 17:00:00', 2, 60, 30, 21, '700200');
insert into tblRooms (InvoiceID, RoomName, Persons, TimeFrom, TimeTo, Price, BTW, RekNum)
  values (1, 'Meeting room Linde', 12, '2026-11-20 09:00:00', '2026-11-20 17:00:00', 250, 21, '700300');
insert into tblInvoicePayments values (1, '2026-11-15 00:00:00', 100);

insert into tblnotes (NoteID, FactID, FactDate, BankAccountID, IsCredit, resid, GroupAccountID) values (1, 1, '2026-11-22 00:00:00', 1, 0, 1, 1);
insert into tblStays values (1, 'Double room', '2026-11-20 00:00:00', '2026-11-22 00:00:00', 2, 1, 0, 95, 2, 6, '700000', 1, 'Half board', 30, 12.5, 4.2, 12, 21, 6);
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (1, 'Minibar', 3.3, 3, 21, '700400');
insert into tblHires (NoteID, RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW, RekNum)
  values (1, 'Bicycle', '2026-11-21 10:00:00', '2026-11-21 16:00:00', 1, 15, 15, 21, '700200');
insert into tblRooms (NoteID, RoomName, Persons, TimeFrom, TimeTo, Price, BTW, RekNum)
  values (1, 'Lounge', 4, '2026-11-21 19:00:00', '2026-11-21 23:00:00', 80, 21, '700300');
insert into tblCommissions values (1, 15, 21, '700500');
insert into tblPrepayAccounts values (1, 50, 6, 'Prepayment account', '700600');

insert into tblnotes (NoteID, FactNo, FactID, FactDate, OGM, DueDate, BankAccountID, IsCredit, CreditNoteID, resid)
  values (2, 1002, 1, '2026-12-01 00:00:00', '987654321098', '2026-12-31 00:00:00', 1, 0, 3, 2);
insert into tblStays (NoteID, Roomtype, DateFrom, DateTo, Adults, Childern, Babies, Price, Aantal, BTW, RekNum)
  values (2, 'Single room', '2026-11-28 00:00:00', '2026-11-30 00:00:00', 1, 0, 0, 80, 2, 6, '700000');
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (2, 'Dinner', 35, 1, 12, '700400');

insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit, resid)
  values (3, 1003, 1, '2026-12-05 00:00:00', 1, 1, 2);
insert into tblStays (NoteID, Roomtype, DateFrom, DateTo, Adults, Childern, Babies, Price, Aantal, BTW, RekNum)
  values (3, 'Single room', '2026-11-28 00:00:00', '2026-11-30 00:00:00', 1, 0, 0, -80, 2, 6, '700000');
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (3, 'Dinner', -35, 1, 12, '700400');
insert into tblHires (NoteID, RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW, RekNum)
  values (3, 'Bicycle', '2026-11-29 10:00:00', '2026-11-29 16:00:00', 2, -30, -15, 21, '700200');
