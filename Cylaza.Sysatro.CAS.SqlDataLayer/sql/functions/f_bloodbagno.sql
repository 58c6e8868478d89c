-- F_BLOODBAGNO: the next whole-blood bag number (BloodBankDAL.BleedingAndComponentEntry GetNextWholeBloodBagNo, called without
-- arguments: select f_bloodbagno as NextBagNo from dual), one after the highest numeric bag number the
-- bleedings hold (BLOODBANKBLEEDINGDETAILS.BBBD_BAGNO, BloodBankDAL.ScreeningApprovalAndBleeding InsertBleedingInfo), zero-padded to
-- 5 digits as GetNextComponentBloodBagNo numbers the component bags.
CREATE OR REPLACE FUNCTION f_bloodbagno() RETURNS text LANGUAGE sql AS $$
    SELECT lpad(n::text, greatest(5, length(n::text)), '0')
      FROM (SELECT coalesce(max(trim(bbbd_bagno)::numeric), 0) + 1 AS n FROM bloodbankbleedingdetails WHERE trim(bbbd_bagno) ~ '^[0-9]+$') last_bag
$$;
