-- GET_PACKAGEITEM(type, package, admission or visit, item, new qty, old qty, surgery): whether a
-- package still covers the item for that patient (ServiceEntryDAL.GetPackageItemAvail,
-- TheaterDAL.GetPackageDetials, which passes the surgery code in place of an item): 'Y' when the
-- quantity the package gives for it (PACKAGEDETAIL_SERVICE.PKN_QTY) is not exceeded by the
-- quantity already entered under the package (PATSERVICE, not cancelled) less the old and plus the
-- new quantity of the line being entered; 'N' when it is, or the package does not hold the item.
CREATE OR REPLACE FUNCTION get_packageitem(p_type text, p_pkcode text, p_no text, p_pdcode text,
                                           p_newqty numeric, p_oldqty numeric, p_srcode text)
RETURNS text LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN allowed IS NOT NULL
                 AND (SELECT coalesce(sum(svn_qty), 0) FROM patservice
                       WHERE ip_no = p_no AND svc_pkcode = p_pkcode AND pd_code = item
                         AND coalesce(svc_cancel, 'N') = 'N') - coalesce(p_oldqty, 0) + coalesce(p_newqty, 0) <= allowed
                THEN 'Y' ELSE 'N' END
      FROM (SELECT coalesce(p_pdcode, p_srcode) AS item) i,
           LATERAL (SELECT sum(pkn_qty) AS allowed FROM packagedetail_service
                     WHERE pk_code = p_pkcode AND pd_code = i.item) a
$$;
