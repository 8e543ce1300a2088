-- Stand-in for the hotel program's SQL Server database: its tables in their plainest form.
-- Company settings: the newest Reg row, the parameters behind dbo.fx_getparam, the hotel IDs.
create table Reg (id integer primary key, Line1 text, Line2 text, Line3 text, Line4 text, Line5 text);
create table tblParams (Name text primary key, Value text);
create table tblHotelIDs (IDHotel int, kvk text);
create table tblBankAccounts (BankAccountID integer primary key, IBAN text, BIC text);
-- Supplier contact per document number (dbo.PeppolSuppierContact).
create table tblSupplierContacts (FactNo int, Tel text, Email text);
-- Customers and the EAS code per VAT country prefix.
create table tblfacturatie (FactID integer primary key, Titles text, Naam text, Contact text, Accounting text, Lang text,
  Adres text, PostCode text, Stad text, Code10 text, Land text, Telephone text, Fax text, Email text, NoBTWPlicht bit,
  IsFirm bit, AccountingEmail text, BTW text, VeniceID int, GSM text, IBAN text, BIC text, VATRegimeID int, IsVat bit,
  SchemeID text, PeppolIdentification text);
create table tblUBLCountries (Code10 text, EAS text);
-- Documents: notes (FactNo set when billed on their own, GroupAccountID when on a group invoice)
-- and group invoices. A credit carries IsCredit; the credited document points to it by CreditNoteID.
create table tblnotes (NoteID integer primary key, FactNo int, FactID int, FactDate datetime, OGM text, DueDate datetime,
  BankAccountID int, IsCredit bit, CreditNoteID int, SchemeID text, PeppolIdentification text, resid int, GroupAccountID int);
create table tblInvoices (InvoiceID integer primary key, IFactNo int, IFactID int, IFactDate datetime, OGM text, DueDate datetime,
  BankAccountID int, IsCredit bit, CreditNoteID int, SchemeID text, PeppolIdentification text);
create table tblpayments (NoteID int, Date datetime, Total real);
create table tblInvoicePayments (InvoiceID int, Date datetime, Payment real);
create table tblReservations (id integer primary key, RefOrder text);
-- Lines. Prices and totals include VAT, BTW is the rate in percent, RekNum the account number.
-- Articles, hires and rooms belong to a note (NoteID) or straight to a group invoice (InvoiceID).
create table tblStays (NoteID int, Roomtype text, DateFrom datetime, DateTo datetime, Adults int, Childern int, Babies int,
  Price real, Aantal int, BTW real, RekNum text, Arrid int, Name text, PriceA real, PriceB real, PriceC real,
  ArrBTWa real, ArrBTWb real, ArrBTWc real);
create table tblArticles (NoteID int, InvoiceID int, Name1 text, Price real, Aantal int, BTW real, RekNum text);
create table tblHires (NoteID int, InvoiceID int, RentalItemName text, TimeFrom datetime, TimeTo datetime, ItemCount int,
  Total real, Price real, BTW real, RekNum text);
create table tblRooms (NoteID int, InvoiceID int, RoomName text, Persons int, TimeFrom datetime, TimeTo datetime, Price real,
  BTW real, RekNum text);
create table tblCommissions (NoteID int, SubTotal real, BTW real, RekNum text);
create table tblPrepayAccounts (NoteID int, PrePayAmount real, BTW real, Description text, RekNum text);

-- Every line's VAT-inclusive total with its account and rate, and the document number it is billed
-- under with the sign of its note or invoice (Teken: -1 for a credit).
create view vwLines as
  select NoteID, null InvoiceID, RekNum, BTW, Price * Aantal SubTotal from tblStays
  union all select NoteID, null, RekNum, ArrBTWa, PriceA * Aantal from tblStays where Arrid is not null and PriceA <> 0
  union all select NoteID, null, RekNum, ArrBTWb, PriceB * Aantal from tblStays where PriceB <> 0
  union all select NoteID, null, RekNum, ArrBTWc, PriceC * Aantal from tblStays where PriceC <> 0
  union all select NoteID, InvoiceID, RekNum, BTW, Price * Aantal from tblArticles
  union all select NoteID, InvoiceID, RekNum, BTW, Total from tblHires
  union all select NoteID, InvoiceID, RekNum, BTW, Price from tblRooms
  union all select NoteID, null, RekNum, BTW, SubTotal from tblCommissions
  union all select NoteID, null, RekNum, BTW, PrePayAmount from tblPrepayAccounts;
create view vwDocumentLines as
  select n.FactNo, l.RekNum, l.BTW, l.SubTotal, case when n.IsCredit = 1 then -1 else 1 end Teken from vwLines l join tblnotes n on l.NoteID = n.NoteID where n.FactNo is not null
  union all select i.IFactNo, l.RekNum, l.BTW, l.SubTotal, case when n.IsCredit = 1 then -1 else 1 end from vwLines l join tblnotes n on l.NoteID = n.NoteID join tblInvoices i on n.GroupAccountID = i.InvoiceID
  union all select i.IFactNo, l.RekNum, l.BTW, l.SubTotal, case when i.IsCredit = 1 then -1 else 1 end from vwLines l join tblInvoices i on l.InvoiceID = i.InvoiceID;
