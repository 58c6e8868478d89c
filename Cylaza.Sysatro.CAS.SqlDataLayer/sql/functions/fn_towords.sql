-- FN_TOWORDS(amount, registration type): a whole amount in words, in capitals, for the printed
-- "<CURRENCY> <words> AND <words> <COIN> ONLY" (PharmacyStoreDAL.NumberToWords, which passes the
-- rupees and the paise apart, and VW_OPPARAM.OPC_NEWREGTYPE, 'C' when not set). Indian grouping
-- (THOUSAND, LAKH, CRORE) as PAssessmentBLL.NumberToWords spells amounts; the 'U' registration
-- type groups by THOUSAND, MILLION, BILLION. Any fraction of the amount is dropped; 0 is ZERO.
CREATE OR REPLACE FUNCTION fn_towords(p_amount numeric, p_regtype text DEFAULT 'C')
RETURNS text LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    v_ones text[] := ARRAY['ONE','TWO','THREE','FOUR','FIVE','SIX','SEVEN','EIGHT','NINE','TEN','ELEVEN','TWELVE',
                           'THIRTEEN','FOURTEEN','FIFTEEN','SIXTEEN','SEVENTEEN','EIGHTEEN','NINETEEN'];
    v_tens text[] := ARRAY['TWENTY','THIRTY','FORTY','FIFTY','SIXTY','SEVENTY','EIGHTY','NINETY'];
    v_n bigint := trunc(abs(coalesce(p_amount, 0)));
    v_names text[];
    v_sizes bigint[];
    v_part bigint;
    v_words text := '';
    v_i integer;
BEGIN
    IF v_n = 0 THEN
        RETURN 'ZERO';
    END IF;
    IF upper(coalesce(p_regtype, 'C')) = 'U' THEN
        v_names := ARRAY['BILLION', 'MILLION', 'THOUSAND', ''];
        v_sizes := ARRAY[1000000000, 1000000, 1000, 1]::bigint[];
    ELSE
        v_names := ARRAY['CRORE', 'LAKH', 'THOUSAND', ''];
        v_sizes := ARRAY[10000000, 100000, 1000, 1]::bigint[];
    END IF;
    FOR v_i IN 1 .. 4 LOOP
        v_part := v_n / v_sizes[v_i];
        v_n := v_n % v_sizes[v_i];
        IF v_part > 0 THEN
            -- only the top group can pass 999 (e.g. 150 crore): spell it the same way
            v_words := v_words || ' ' || CASE WHEN v_part > 999 THEN fn_towords(v_part, p_regtype) ELSE
                       trim(CASE WHEN v_part >= 100 THEN v_ones[v_part / 100] || ' HUNDRED ' ELSE '' END
                            || CASE WHEN v_part % 100 >= 20 THEN v_tens[v_part % 100 / 10 - 1] || ' ' || coalesce(v_ones[nullif(v_part % 10, 0)], '')
                                    WHEN v_part % 100 > 0 THEN v_ones[v_part % 100] ELSE '' END) END
                       || ' ' || v_names[v_i];
        END IF;
    END LOOP;
    RETURN trim(regexp_replace(v_words, '\s+', ' ', 'g'));
END $$;
