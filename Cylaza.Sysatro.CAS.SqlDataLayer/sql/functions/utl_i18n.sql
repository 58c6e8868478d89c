-- UTL_I18N.UNESCAPE_REFERENCE(text): LabResultDAL.LabFilterLookups.vb:288 (GetLabProGroup, no BLL calls it) turns the
-- XML-escaped text of XMLAGG(..).EXTRACT('//text()') back into the plain codes. Oracle's package
-- function: the character references &lt; &gt; &quot; &apos; and &amp; become < > " ' and &.
CREATE SCHEMA IF NOT EXISTS utl_i18n;
CREATE OR REPLACE FUNCTION utl_i18n.unescape_reference(p_str text) RETURNS text
LANGUAGE sql IMMUTABLE AS $$
    SELECT pg_catalog.replace(pg_catalog.replace(pg_catalog.replace(pg_catalog.replace(pg_catalog.replace(
        p_str, '&lt;', '<'), '&gt;', '>'), '&quot;', '"'), '&apos;', ''''), '&amp;', '&')
$$;
