-- GEN_PHADAM_NO: the next damage entry number PHADAMAST.DM_NO of an outlet (DamageDAL.GetDamageSlno),
-- a running number per outlet.
CREATE OR REPLACE FUNCTION gen_phadam_no(p_oucode text)
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(dm_no::numeric), 0) + 1)::text
      FROM phadamast
     WHERE ou_code = p_oucode AND dm_no ~ '^[0-9]+$'
$$;
