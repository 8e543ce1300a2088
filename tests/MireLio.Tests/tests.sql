-- Test documents beside the stand-in's sample data.
-- 1004: a note not flagged IsCredit whose total is negative (dbo.ACC_UBL_Type calls it a credit note).
insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit) values (4, 1004, 1, '2026-12-06 00:00:00', 1, 0);
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (4, 'Refund', -20, 1, 21, '700400');
-- 1005: three lines of 10.00 at 21%, paid up to 2 cents, with the customer's Peppol ID on the document.
insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit, SchemeID, PeppolIdentification)
  values (5, 1005, 1, '2026-12-07 00:00:00', 1, 0, '0208', '0987654321');
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (5, 'Lunch', 10, 1, 21, '700400'), (5, 'Parking', 10, 1, 21, '700400'), (5, 'Laundry', 10, 1, 21, '700400');
insert into tblpayments values (5, '2026-12-07 00:00:00', 29.98);
-- 1006: a customer without VAT number.
insert into tblfacturatie (FactID, Naam, Contact, Adres, PostCode, Stad, Code10, BTW, VeniceID, IsVat)
  values (2, 'Marie Dubois', '', 'Rue Haute 3', '1000', 'Bruxelles', 'BE', '', 7, 0);
insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit) values (6, 1006, 2, '2026-12-08 00:00:00', 1, 0);
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (6, 'Room', 100, 1, 6, '700000');
-- 1007: a stay whose count can't be read.
insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit) values (7, 1007, 1, '2026-12-09 00:00:00', 1, 0);
insert into tblStays (NoteID, Roomtype, DateFrom, DateTo, Adults, Childern, Babies, Price, Aantal, BTW, RekNum)
  values (7, 'Suite', '2026-12-01 00:00:00', '2026-12-02 00:00:00', 2, 0, 0, 200, null, 6, '700000');
-- 2002: a credited group invoice with a rental line (2 items, 60.00 in all) and a room.
insert into tblInvoices (InvoiceID, IFactNo, IFactID, IFactDate, BankAccountID, IsCredit) values (2, 2002, 1, '2026-12-10 00:00:00', 1, 1);
insert into tblHires (InvoiceID, RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW, RekNum)
  values (2, 'Projector', '2026-11-20 14:30:00', '2026-11-20 17:00:00', 2, -60, -30, 21, '700200');
insert into tblRooms (InvoiceID, RoomName, Persons, TimeFrom, TimeTo, Price, BTW, RekNum)
  values (2, 'Meeting room Linde', 12, '2026-11-20 09:00:00', '2026-11-20 17:00:00', -250, 21, '700300');

-- 2003: a group invoice with a credited note (Teken -1) holding a hire, a room, a commission and a prepayment account.
insert into tblInvoices (InvoiceID, IFactNo, IFactID, IFactDate, BankAccountID, IsCredit) values (3, 2003, 1, '2026-12-11 00:00:00', 1, 0);
insert into tblArticles (InvoiceID, Name1, Price, Aantal, BTW, RekNum) values (3, 'Meeting package', 300, 1, 21, '700100');
insert into tblnotes (NoteID, FactID, FactDate, BankAccountID, IsCredit, GroupAccountID) values (8, 1, '2026-12-11 00:00:00', 1, 1, 3);
insert into tblHires (NoteID, RentalItemName, TimeFrom, TimeTo, ItemCount, Total, Price, BTW, RekNum)
  values (8, 'Bicycle', '2026-12-10 10:00:00', '2026-12-10 16:00:00', 2, 30, 15, 21, '700200');
insert into tblRooms (NoteID, RoomName, Persons, TimeFrom, TimeTo, Price, BTW, RekNum)
  values (8, 'Lounge', 4, '2026-12-10 19:00:00', '2026-12-10 23:00:00', 80, 21, '700300');
insert into tblCommissions values (8, 15, 21, '700500');
insert into tblPrepayAccounts values (8, 50, 6, 'Prepayment account', '700600');
-- 1008: a credit note that also takes back a charge of 10.00 (a line of its own sign).
insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit) values (9, 1008, 1, '2026-12-12 00:00:00', 1, 1);
insert into tblStays (NoteID, Roomtype, DateFrom, DateTo, Adults, Childern, Babies, Price, Aantal, BTW, RekNum)
  values (9, 'Single room', '2026-12-01 00:00:00', '2026-12-03 00:00:00', 1, 0, 0, -80, 2, 6, '700000'),
         (9, 'Late checkout', '2026-12-03 00:00:00', '2026-12-03 00:00:00', 1, 0, 0, 10, 1, 6, '700000');
-- 1009: a credit note whose 6% stay has the same net amount (8.26) as its three 21% lines of 10.00.
insert into tblnotes (NoteID, FactNo, FactID, FactDate, BankAccountID, IsCredit) values (10, 1009, 1, '2026-12-13 00:00:00', 1, 1);
insert into tblStays (NoteID, Roomtype, DateFrom, DateTo, Adults, Childern, Babies, Price, Aantal, BTW, RekNum)
  values (10, 'Day room', '2026-12-01 00:00:00', '2026-12-01 00:00:00', 1, 0, 0, -8.76, 1, 6, '700000');
insert into tblArticles (NoteID, Name1, Price, Aantal, BTW, RekNum) values (10, 'Lunch', -10, 1, 21, '700400'), (10, 'Parking', -10, 1, 21, '700400'), (10, 'Laundry', -10, 1, 21, '700400');
