-- GEN_VSNO(flag, hospital): the next VISITMAST.VS_NO (VisitDAL, RegistrationDAL, ReferenceDAL,
-- CANewRegistrationDAL), the hospital's running visit number as 6 digits ('000001' for the first,
-- the care desk's own fallback). The flag ('N') is passed by every caller and does not change
-- the number.
CREATE OR REPLACE FUNCTION gen_vsno(p_flag text, p_mhcode text)
RETURNS text LANGUAGE sql AS $$
    SELECT lpad((coalesce(max(vs_no::numeric), 0) + 1)::text, 6, '0')
      FROM visitmast
     WHERE mh_code = p_mhcode AND vs_no ~ '^[0-9]+$'
$$;
