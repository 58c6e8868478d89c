-- DBMS_LOB.SUBSTR(lob, amount, offset): ReferenceDAL.vb:731 (ReferenceBLL.GetReferencePatient),
-- InPatientDAL.GetEMRInPatientList.vb:76, TheaterDAL.MultipleSurgeonRequests.vb:254, PharmacyStoreDAL.PurchaseOrderListAndRequestItems.vb:210 and the other callers cut
-- a WM_CONCAT/LISTAGG list to its first 3000 or 3900 characters. Oracle's package, with its
-- defaults (32767 characters from the first); the amount comes before the offset.
CREATE SCHEMA IF NOT EXISTS dbms_lob;
CREATE OR REPLACE FUNCTION dbms_lob.substr(p_lob text, p_amount numeric DEFAULT 32767, p_offset numeric DEFAULT 1) RETURNS text
LANGUAGE sql IMMUTABLE AS $$ SELECT pg_catalog.substr(p_lob, p_offset::int, p_amount::int) $$;
