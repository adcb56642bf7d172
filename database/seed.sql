-- Seed for a try and for tests: business entity DEM, ledger A (periods 2025001-2025012, current
-- 2025001, 12 per year), user DEMO with password demo. Packed records follow the class-schema layouts
-- PS_DB and LA_LD of 005 My/Resources/Resources.resx and the POD offsets read by 003 velvatixIdentity
-- (role at 107, status at 300, e-mail at 301, velvatixHash.Hash(user & password) in 50 at 432).
INSERT INTO [SSINSTAL] ([INS_TB], [INS_KEY], [SUN_DATA]) VALUES ('DBA', 'DEM', 'DEMDemo entity                   dd/MM/yyyy                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                                YY2.,            2')
GO
INSERT INTO [SSRFMSC] ([SUN_DB], [SUN_TB], [KEY_FIELDS], [LOOKUP], [UPDATED], [SUN_DATA]) VALUES ('DEM', 'LDG', 'DEM', '', '20250101', '202500112 202500120250122025010120251231                      EUR')
GO
INSERT INTO [SALFMSC] ([D_BASE], [A_B], [HIGH_JRNAL], [HIGH_CLRDN], [VERSION], [LANG_CODE], [FIRST_ROUGH_JNL]) VALUES ('DEM', 'A', '0000000', '00000', '420', '01', '')
GO
INSERT INTO [SSINSTAL] ([INS_TB], [INS_KEY], [SUN_DATA]) VALUES ('POD', 'DEMO', '                                                                                                          ADMIN                                                                                                                                                                                             demo@localhost                                                                                                                     69125951e747df6ed71100ac6d0fb7b9473d2350379f789548')
GO
