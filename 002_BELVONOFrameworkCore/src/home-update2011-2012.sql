-- Brings an SOS Home 2011 catalog to the 2012 schema. Catalog.MigrationScripts hands it out for
-- the span SOSHOME2011 to SOSHOME2012, and the caller runs it on the 2012 catalog.
update application_settings set db_version = '2012.1.0', app_version = '2012'
GO
