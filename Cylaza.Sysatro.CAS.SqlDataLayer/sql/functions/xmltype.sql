-- Oracle's XMLType as the code uses it to join rows into one string (NSBloodReturnDAL.vb:66,
-- TheaterDAL.vb:45, BloodBankDAL.BloodRequests.vb:47, BloodBankDAL.CrossMatchEntry.vb:160, DentalOrderingDAL.DentalCoordinatesAndItems.vb:87 and
-- the other XMLAGG callers): XMLAGG(XMLELEMENT(e, x, ',').EXTRACT('//text()')),
-- RTRIM(XMLAGG(..).EXTRACT('//text()'), ','), XMLAGG(..).GetClobVal(). The stand-in writes the
-- methods x.EXTRACT(path) and x.GETCLOBVAL() as these functions; XMLAGG and XMLELEMENT are
-- PostgreSQL's own.
-- x.EXTRACT(path): the nodes the path selects in x (the code's '//text()': the text of all its
-- elements, escaped as XML, & as &amp;, as Oracle gives it), NULL where there are none. x goes
-- inside one element first, as XMLAGG gives several elements and XPath wants one document.
CREATE OR REPLACE FUNCTION public.xmltype_extract(p_xml xml, p_path text) RETURNS xml
LANGUAGE sql IMMUTABLE STRICT AS $$
    SELECT xmlagg(n) FROM unnest(xpath(p_path, xmlelement(name x, p_xml))) n
$$;
-- x.GETCLOBVAL(): the XML as text.
CREATE OR REPLACE FUNCTION public.xmltype_getclobval(p_xml xml) RETURNS text
LANGUAGE sql IMMUTABLE STRICT AS $$ SELECT p_xml::text $$;
-- Oracle turns an XMLType into text where text is wanted (TRIM, RTRIM, SUBSTR, INSTR, REPLACE of
-- XMLAGG(..)); PostgreSQL's own cast from xml to text is for assignment only: made implicit.
UPDATE pg_catalog.pg_cast SET castcontext = 'i' WHERE castsource = 'xml'::regtype AND casttarget = 'text'::regtype;
