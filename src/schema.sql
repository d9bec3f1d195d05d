-- The tables and columns that clsCourierService reads and writes.
create table sale_salesinvoice (invoiceid bigint primary key, invoiceno text, invoicedate date, partyid bigint, branchid integer, online_created boolean, grosstotal numeric, nettotal numeric, shippingname text, shippingaddress text, billingaddress text, party_wise_unique_no text, awbnodetail text);
create table sale_salesinvoicedetail (invoicedetailid bigint primary key, invoiceid bigint, deliverynoteid bigint, itemid bigint, baseqty numeric, altqty numeric, amount numeric, grossamount numeric);
create table sale_sifielddetail (siid bigint, fieldid bigint, fieldvalue text);
create table sale_dlnfielddetail (deliverynoteid bigint, fieldid bigint, fieldvalue text);
create table comn_fieldmaster (fieldid bigint primary key, fieldname text, fieldfor text, fieldtypeid bigint);
create table comn_fieldmaster_types (typeid bigint primary key, typename text);
create table comn_couriermaster (courierid bigint primary key, couriername text, priority integer, isactive boolean);
create table comn_pincodemaster (courierid bigint, pincode text, isactive boolean);
create table comn_courierintegrationconfiguration (courierid bigint primary key, accountnumber text, meternumber text, testkey text, testpassword text, apitype text, area text, areacode text, bindingconfiguration text);
create table comn_fixedseriescourierconfiguration (detailid bigint primary key, courierid bigint, branchid integer, fromrange numeric, torange numeric, lasttransactionused numeric not null default 0, isfullyused boolean not null default false);
create table branchmaster (branchid integer primary key, branchname text, branchshortname text, address text, pincode text, contactno text, stateid bigint, cityid bigint);
create table comn_partymaster (partyid bigint primary key, partyname text, address text, phoneno text, pincode text, cityid bigint, stateid bigint, countryid bigint);
create table comn_citymaster (cityid bigint primary key, cityname text);
create table comn_statemaster (stateid bigint primary key, statename text);
create table comn_countrymaster (countryid bigint primary key, countryname text);
create table stor_itemmaster (itemid bigint primary key, itemname text, itemcode text, density numeric, exciseclassificationid bigint);
create table acc_exciseclassification (exciseclassificationid bigint primary key, code text);
create table sale_salesinvoiceawbdetail (tableid serial primary key, invoiceid bigint, invoicedetailid bigint, awbno text, destinationarea text, destinationlocation text, lenght numeric, width numeric, height numeric, weight numeric, pdffilepath text);
