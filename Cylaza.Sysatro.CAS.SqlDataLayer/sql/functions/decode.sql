-- DECODE beyond what orafce has (its decode takes at most three search pairs, with subject and
-- search values of one type) for the code's DECODE calls. One overload per type row below and
-- number of pairs, with and without a default; a NULL subject matches a NULL search value, as in
-- Oracle. Subject, search values, results, fewest pairs (up to 14):
--   numeric, integer, text/numeric/timestamp, 1: DECODE(NVL(numeric_col, 0), 1, 'Y', 0, 'N')
--     (UserProfileDAL.GetUserRights);
--   any type, the same type, text/numeric/timestamp, 4: more pairs than orafce's;
--   text, text, text, 1: a bind value as subject or search (SettingsDAL.GetHospitalSettings'
--     decode(?,'Y',nvl(..),..)), which the stand-in sends as an untyped NULL when empty, and
--     orafce's decode(anyelement, anyelement, ...) cannot take two untyped arguments ("could not
--     determine polymorphic type"); Oracle binds strings as VARCHAR2;
--   text, text, numeric, 1: a literal subject and search with numeric results (DiagnoLinkDAL's
--     Decode('N','N', <claim amount>, <copayment>)), which orafce cannot resolve either.
DO $$
DECLARE
    sig text; n int; d boolean; args text; body text;
BEGIN
    FOREACH sig IN ARRAY ARRAY['numeric,integer,text,1', 'numeric,integer,numeric,1', 'numeric,integer,timestamp,1',
                               'anyelement,anyelement,text,4', 'anyelement,anyelement,numeric,4',
                               'anyelement,anyelement,timestamp,4', 'text,text,text,1', 'text,text,numeric,1'] LOOP
        FOR n IN split_part(sig, ',', 4)::int..14 LOOP
            FOREACH d IN ARRAY ARRAY[false, true] LOOP
                args := split_part(sig, ',', 1);
                body := 'CASE';
                FOR i IN 1..n LOOP
                    args := args || ', ' || split_part(sig, ',', 2) || ', ' || split_part(sig, ',', 3);
                    body := body || format(' WHEN $1 IS NOT DISTINCT FROM $%s THEN $%s', 2 * i, 2 * i + 1);
                END LOOP;
                IF d THEN
                    args := args || ', ' || split_part(sig, ',', 3);
                    body := body || format(' ELSE $%s', 2 * n + 2);
                END IF;
                EXECUTE format('CREATE OR REPLACE FUNCTION public.decode(%s) RETURNS %s LANGUAGE sql IMMUTABLE AS %L',
                               args, split_part(sig, ',', 3), 'SELECT ' || body || ' END');
            END LOOP;
        END LOOP;
    END LOOP;
END $$;

-- DECODE whose results differ in type: Oracle returns the type of the first result (VARCHAR2 when
-- it is NULL) and converts the others to it. For a numeric subject with one integer search value
-- and a default: a text first result gives text, a numeric first result gives numeric, e.g.
-- MedProductionDAL's DECODE(NVL(loose,0), 0, qty, DECODE(frac, 0, qty || '.' || loose, n + m)).
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, numeric) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4::text END $$;
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, numeric, text) RETURNS numeric LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4::numeric END $$;
-- Two text results and a numeric default give text, e.g. PharmacyStoreDAL.PurchaseOrderListAndRequestItems.vb:232's
-- DECODE(SIGN(days), -1, 'Expired', 0, '', days) (PharmacyStoreBLL.GetPurchaseOrderList); the number
-- as Oracle writes it, without trailing zeros (5, not the date difference's 5.0000000000000000).
CREATE OR REPLACE FUNCTION public.decode(numeric, integer, text, integer, text, numeric) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 WHEN $1 IS NOT DISTINCT FROM $4 THEN $5 ELSE trim_scale($6)::text END $$;

-- DECODE(text, text, 0, 1): both orafce's decode(anyelement, anyelement, integer, integer) and the
-- text/numeric one above would take it (EMRAppDAL.vb:26, MobAppSettingsBLL.GetHospitalList's
-- default hospital first); this one takes it.
CREATE OR REPLACE FUNCTION public.decode(text, text, integer, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4 END $$;
-- DECODE(SIGN(0 - COUNT(*)), -1, 'Y', 'N'): PostgreSQL's SIGN of a whole number is double
-- precision, Oracle's a NUMBER (BloodBankDAL.ReservationAndBulkSale.vb:457, the segment-number check of BloodBankBLL).
CREATE OR REPLACE FUNCTION public.decode(double precision, integer, text, text) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4 END $$;
-- DECODE(NVL(date_col, TO_DATE(..)), TO_DATE(..), '', TO_CHAR(date_col, ..)): a timestamp column met
-- with orafce's TO_DATE result (oracle.date, a domain over timestamp, which orafce's
-- decode(anyelement, anyelement, ..) does not take as the column's type); text, as Oracle's first
-- result '' (NULL) gives (LabResultDAL.NormalValueResultAndMethods.vb:143, LabResultBLL.GetNormalValueResult's panic date).
CREATE OR REPLACE FUNCTION public.decode(timestamp, oracle.date, text, text) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 IS NOT DISTINCT FROM $2 THEN $3 ELSE $4 END $$;
-- DECODE(NVL(text_col, 0), 1, 1, 0): Oracle turns the subject into the first search value's type, a
-- number (OPMEDICINEPRESC.BMC_SLNO as the OP prescriptions' Billed in IPPrescriptionDAL.LoadPreviousPrescription/.MedicineStatusAndOPPrescription/.OpPrescriptionsAndMedNames,
-- IPPrescriptionBLL.LoadOPPrescriptions).
CREATE OR REPLACE FUNCTION public.decode(text, integer, integer, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1::numeric IS NOT DISTINCT FROM $2 THEN $3 ELSE $4 END $$;
