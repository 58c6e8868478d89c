-- PROC_IPCHANGEINSURANCE(admission, patient, hospital, scheme, insurance serial): IpDischargeBillDAL
-- GetProcedureInsurance, GetProcedureScheme, ReloadProcedureInsurance, ChangeIPCustomer
-- (IpDischargeBillBLL), an admission's insurance or scheme changed or reloaded. Its charges not
-- yet in a discharge bill take the scheme and insurance (lab/general and pharmacy bills, surgeries,
-- services, visits), the admission too (the callers set it again with what goes with it), and the
-- policy's IP recalculation flag (PATINSURANCE.PTC_IPRECALCREQUIRED, GetRecalcFlagForInsurance) is
-- cleared, the charges now being on it.
CREATE OR REPLACE PROCEDURE proc_ipchangeinsurance(p_ipno text, p_ptno text, p_mhcode text, p_sccode text, p_insslno text)
LANGUAGE plpgsql AS $$
BEGIN
    UPDATE ipadmiss SET sc_code = p_sccode, ins_slno = p_insslno WHERE ip_no = p_ipno;
    UPDATE billmast SET sc_code = p_sccode, ins_slno = p_insslno WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(bmc_cancel, 'N') = 'N';
    UPDATE pbillmast SET sc_code = p_sccode, ins_slno = p_insslno WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(bmc_cancel, 'N') = 'N';
    UPDATE patsurgery SET sc_code = p_sccode, ins_slno = p_insslno WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(src_cancel, 'N') = 'N';
    UPDATE patservice SET ins_slno = p_insslno WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(svc_cancel, 'N') = 'N';
    UPDATE patvisit SET ins_slno = p_insslno WHERE ip_no = p_ipno AND dmc_slno IS NULL AND coalesce(vsc_cancel, 'N') = 'N';
    UPDATE patinsurance SET ptc_iprecalcrequired = 'N' WHERE ins_slno = p_insslno;
END $$;

-- With a room category, 'Y' and a room type (GetProcedureInsurance from the room screen; NULL room
-- type keeps each stay's own): the same, and the stays not yet in a discharge bill are billed in
-- that category and room type, their rent lines written anew (PROC_DAILYROOMRENTCALC).
CREATE OR REPLACE PROCEDURE proc_ipchangeinsurance(p_ipno text, p_ptno text, p_mhcode text, p_sccode text, p_insslno text,
                                                   p_rccode text, p_room text, p_rtcode text)
LANGUAGE plpgsql AS $$
BEGIN
    CALL proc_ipchangeinsurance(p_ipno, p_ptno, p_mhcode, p_sccode, p_insslno);
    IF p_room = 'Y' THEN
        UPDATE rmall r SET rmc_rccode = p_rccode, rmc_rtcode = coalesce(p_rtcode, r.rmc_rtcode)
         WHERE r.ip_no = p_ipno AND NOT EXISTS (SELECT 1 FROM rmrentdetl b WHERE b.ip_no = r.ip_no AND b.rm_slno = r.rm_slno AND b.dmc_slno IS NOT NULL);
        CALL proc_dailyroomrentcalc(p_mhcode, p_ipno, p_ptno);
    END IF;
END $$;
