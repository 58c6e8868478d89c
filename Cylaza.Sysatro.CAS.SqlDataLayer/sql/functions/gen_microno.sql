-- GEN_MICRONO (no arguments): the next microbiology number MICROMAST.MR_NO (LabResultDAL
-- SaveMicroscopyResultEntry, SaveCultruSesitvityResult, SaveMicrobiologyResult,
-- SaveMicrobiologyResultType7), a running number, 1 for the first.
CREATE OR REPLACE FUNCTION gen_microno()
RETURNS text LANGUAGE sql AS $$
    SELECT (coalesce(max(mr_no::numeric), 0) + 1)::text FROM micromast WHERE mr_no ~ '^[0-9]+$'
$$;
