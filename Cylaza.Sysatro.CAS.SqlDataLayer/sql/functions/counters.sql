-- Counters the code reads for the next number and never moves (the Oracle side did): each insert of
-- the numbered row adds one to its counter, so the next save reads the next number.
--   LASTSLNOOPYEARLY OPB/CRQ: OPChartIssueDAL.GetSlno (OPChartIssueBLL.SaveChartIssue), RECORDREQUISITION
--     (rows stored in LASTSLNOOPYEARLY_STORED, see the view below)
--   LASTSLNOBLOODYEARLY BLD/BDR: BloodBankDAL.ParametersAndWholeBlood.vb:277 (donor id), DONORLIST
--   PSTPARAM.PSN_LSINO: PharmacyStoreDAL.vb:322, .GRNToDirectStoreIssue/.QuotationSelectionLevel4/.GRNToStoreToStoreIssue/.StoreIssueGRNAndClaimSaves (store issue SI_NO), SISMEDMAST
--   ACC_VHR_SLNO.NSLNO_LAST_JRN/NSLNO_LAST_CB, ACC_SETUP.NSET_LST_VHRNO: FAInterfaceDAL.CreateVoucher.vb:40,43,110,114,116
--     (FAInterfaceBLL.CreateVoucher, voucher serial and number), ACC_JOURNAL, ACC_CB_BOOK
-- LASTSLNO_COUNT(counter table, module, transaction, hospital column): the counter of the current
-- year (as the readers take it), its row created on the year's first number.
CREATE OR REPLACE FUNCTION lastslno_count() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE
    v_mhcode text := to_jsonb(NEW) ->> TG_ARGV[3];
    v_year text := to_char(localtimestamp, 'YYYY');
    v_rows bigint;
BEGIN
    EXECUTE format('UPDATE %I SET lan_lastslno = coalesce(lan_lastslno, 0) + 1
                     WHERE lnc_module = $1 AND lnc_trans = $2 AND mh_code IS NOT DISTINCT FROM $3 AND la_year = $4', TG_ARGV[0])
       USING TG_ARGV[1], TG_ARGV[2], v_mhcode, v_year;
    GET DIAGNOSTICS v_rows = ROW_COUNT;  -- EXECUTE does not set FOUND
    IF v_rows = 0 THEN
        EXECUTE format('INSERT INTO %I (lnc_module, lnc_trans, mh_code, la_year, lan_lastslno) VALUES ($1, $2, $3, $4, 1)', TG_ARGV[0])
           USING TG_ARGV[1], TG_ARGV[2], v_mhcode, v_year;
    END IF;
    RETURN NULL;
END $$;

CREATE OR REPLACE TRIGGER recordrequisition_crq AFTER INSERT ON recordrequisition
    FOR EACH ROW EXECUTE FUNCTION lastslno_count('lastslnoopyearly_stored', 'OPB', 'CRQ', 'rrc_mhcode');
CREATE OR REPLACE TRIGGER donorlist_bdr AFTER INSERT ON donorlist
    FOR EACH ROW EXECUTE FUNCTION lastslno_count('lastslnobloodyearly', 'BLD', 'BDR', 'mh_code');

-- LASTSLNOOPYEARLY: OPChartIssueDAL.vb:107 reads the OPB/CRQ counter of the hospital and year before
-- the year's first requisition creates its row; the current year's row reads 0 for each hospital
-- (MULTIHOSPITAL) until then, so that first requisition takes 1.
CREATE OR REPLACE VIEW lastslnoopyearly AS
SELECT lan_lastslno, la_year, lnc_module, lnc_trans, mh_code FROM lastslnoopyearly_stored
UNION ALL
SELECT 0, to_char(localtimestamp, 'YYYY'), 'OPB', 'CRQ', m.mh_code FROM multihospital m
 WHERE NOT EXISTS (SELECT 1 FROM lastslnoopyearly_stored s WHERE s.lnc_module = 'OPB' AND s.lnc_trans = 'CRQ'
                      AND s.mh_code = m.mh_code AND s.la_year = to_char(localtimestamp, 'YYYY'));

-- PSTPARAM.PSN_LSINO: the store's last issue number, moved by each issue (SISMEDMAST row) of the store.
CREATE OR REPLACE FUNCTION pstparam_lsino_count() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    UPDATE pstparam SET psn_lsino = coalesce(psn_lsino, 0) + 1 WHERE st_code = NEW.st_code;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER sismedmast_lsino AFTER INSERT ON sismedmast
    FOR EACH ROW EXECUTE FUNCTION pstparam_lsino_count();

-- ACC_VHR_SLNO (one row): the last journal and cash/bank voucher serials; ACC_SETUP: the last voucher
-- number of a book, financial year and voucher type ('J', or the cash/bank voucher's 'R'/'P').
-- CreateVoucher writes last + 1 of each; each ACC_JOURNAL / ACC_CB_BOOK row moves them to what it holds.
CREATE OR REPLACE FUNCTION acc_journal_count() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    UPDATE acc_vhr_slno SET nslno_last_jrn = NEW.njrn_slno::numeric;
    UPDATE acc_setup SET nset_lst_vhrno = NEW.njrn_number::numeric
     WHERE nbook_code = NEW.nbook_code AND nfin_slno = NEW.nfin_slno AND cset_vhr_type = 'J';
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER acc_journal_count AFTER INSERT ON acc_journal
    FOR EACH ROW EXECUTE FUNCTION acc_journal_count();

CREATE OR REPLACE FUNCTION acc_cb_book_count() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    UPDATE acc_vhr_slno SET nslno_last_cb = NEW.nvhr_slno::numeric;
    UPDATE acc_setup SET nset_lst_vhrno = NEW.nvhr_number::numeric
     WHERE nbook_code = NEW.nbook_code AND nfin_slno = NEW.nfin_slno AND cset_vhr_type = NEW.cvhr_v_type;
    RETURN NULL;
END $$;
CREATE OR REPLACE TRIGGER acc_cb_book_count AFTER INSERT ON acc_cb_book
    FOR EACH ROW EXECUTE FUNCTION acc_cb_book_count();
