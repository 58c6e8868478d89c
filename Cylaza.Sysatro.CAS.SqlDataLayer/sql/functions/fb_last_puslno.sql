-- FB_LAST_PUSLNO: the next PURMAST.PUC_SLNO of a purchase received from a stock transfer
-- (PharmacyStoreDAL.PendingTransferredStockSave), given the year and the hospital: year || hospital || a 6-digit running
-- number, as FB_LAST_POSLNO numbers the orders. With CheckVersionNo "Ver4" the caller passes only
-- TRUNC(SYSDATE): then the date's year || a 6-digit running number.
CREATE OR REPLACE FUNCTION fb_last_puslno(p_year numeric, p_mhcode text)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('purmast', 'puc_slno', p_year::text || coalesce(p_mhcode, '')) $$;

CREATE OR REPLACE FUNCTION fb_last_puslno(p_date timestamp)
RETURNS text LANGUAGE sql AS $$ SELECT next_serial('purmast', 'puc_slno', to_char(p_date, 'YYYY')) $$;
