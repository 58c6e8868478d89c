-- IDENT_CURRENT('TABLE'): the last key generated for the table's identity column (in any
-- session), read right after an insert to hand the new key back (HospitalGroupDAL, DoctorDAL,
-- SalutationDAL: "select IDENT_CURRENT('HOSPITALGROUP') as LastID"). NULL before the first one.
CREATE OR REPLACE FUNCTION ident_current(p_table text) RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT pg_sequence_last_value(pg_get_serial_sequence(lower(p_table), a.attname)::regclass)::numeric
      FROM pg_attribute a
     WHERE a.attrelid = lower(p_table)::regclass AND a.attidentity <> '' AND NOT a.attisdropped
     LIMIT 1
$$;
