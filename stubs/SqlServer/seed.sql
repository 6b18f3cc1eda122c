-- The stand-in's database, made anew at each start: the QRDA save folder read by GenerateCatI.
CREATE TABLE mu_setup (ccr_path NVARCHAR(260));
INSERT INTO mu_setup (ccr_path) VALUES ('qrda_output');
