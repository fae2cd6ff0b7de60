-- MACRO5 run database (SQLite): the tables and columns that CMACROSimulation.Save, Load and Delete
-- and the parameter classes' Save*/Load* use, under the names the code gives them.
CREATE TABLE [Run_ID] (R_ID INTEGER PRIMARY KEY AUTOINCREMENT, ID_No INTEGER, Run_name TEXT,
  Modified_date DATETIME, Run_description TEXT, MaxNumLayers INTEGER, NumLayers INTEGER, NHori INTEGER,
  Rainfall_file TEXT, Period_file1 TEXT, Met_file TEXT, Period_file8 TEXT, period_file10 TEXT,
  Driving_file TEXT, PeriodMetab TEXT, Outputfiledir TEXT, TensionFile TEXT);
CREATE TABLE [Set-up] (R_ID INTEGER, startdat DATETIME, enddat DATETIME, OUTINTM INTEGER,
  OUTINTD INTEGER, OutputFileName TEXT);
CREATE TABLE [General] (R_ID INTEGER, Nlayer INTEGER, NHorizon INTEGER, Profilnamn TEXT,
  Location TEXT, Landusage TEXT, Classify TEXT);
CREATE TABLE [Options] (R_ID INTEGER, averagex INTEGER, averaget INTEGER, averageg INTEGER,
  averaged INTEGER, outforn INTEGER, instate INTEGER, outstate INTEGER, drivpg INTEGER,
  lisallv INTEGER, Chapar INTEGER, addsim INTEGER, validpg INTEGER, Solute INTEGER,
  Rainfall INTEGER, nitrate INTEGER, irrigate INTEGER, crop INTEGER, tiledrain INTEGER,
  boundary INTEGER, initial INTEGER, evaporate INTEGER, driving INTEGER, metabolit INTEGER,
  colloid INTEGER, immobile INTEGER, Massunits INTEGER, hysteres INTEGER, Hydraulic INTEGER,
  Managemen INTEGER, Kinetic INTEGER, crust INTEGER, upstream INTEGER, specout INTEGER,
  degkin INTEGER, tempini INTEGER, varten INTEGER);
CREATE TABLE [Properties] (R_ID INTEGER, horiz_no INTEGER, Designat TEXT, NLayer INTEGER,
  thick REAL, Sand REAL, Silt REAL, Clay REAL, structur TEXT, Bulk REAL, Orgc REAL, Texture TEXT,
  pH REAL, macro1 REAL DEFAULT 0);
CREATE TABLE [soil profile] (R_ID INTEGER, Layer_no INTEGER, Z REAL);
CREATE TABLE [Physical parameters] (R_ID INTEGER, Layer_no INTEGER, Xmpor REAL, Tporv REAL,
  Wilt REAL, Gamma REAL, Resid REAL, Cten REAL, Zlamb REAL, Ksatmin REAL, Ksm REAL, Zn REAL,
  Zm REAL, Zp REAL, Za REAL, Ascale REAL, Scalepsi REAL, Scalevg REAL, trap_air REAL);
CREATE TABLE [Crop] (R_ID INTEGER, Year INTEGER, Ncrop INTEGER, CropName TEXT, Rootinit REAL,
  Rootmax REAL, Rootdep REAL, Cform REAL, Rpin REAL, Fawc REAL, Critair REAL, Beta REAL,
  Cancap REAL, Zalp REAL, Idstart INTEGER, Idmax INTEGER, Iharv INTEGER, Zhmin REAL, Laic REAL,
  Laimin REAL, Laimax REAL, Zdatemin REAL, Dform REAL, Laihar REAL, Hmax REAL, Rsmin REAL,
  Atten REAL, Hcrop REAL, Rsurf REAL, Waten REAL, Ri50 REAL, Vpd50 REAL, Idstart2 INTEGER,
  Idmax2 INTEGER, Iharv2 INTEGER, Zdatemin2 INTEGER);
CREATE TABLE [Irrigation] (R_ID INTEGER, critdef REAL, IRRYEARS INTEGER, IRRSAME INTEGER,
  NIRR INTEGER);
CREATE TABLE [Irrigation()] (R_ID INTEGER, IrrGroup INTEGER, irryear INTEGER, irrig_no INTEGER,
  Irrday INTEGER, Amir REAL, Irrstart REAL, Irrend REAL, Zfint REAL, Conci REAL);
CREATE TABLE [IB conditions] (R_ID INTEGER, Bgrad REAL, Concin REAL, Area REAL, Gwflux REAL,
  Boten REAL, Partinit REAL, cons_sta REAL, I_Ascale REAL);
CREATE TABLE [IB conditions()] (R_ID INTEGER, Layer_no INTEGER, TempIni REAL, ThetaIni REAL,
  SolInit REAL);
CREATE TABLE [Site] (R_ID INTEGER, Annamp REAL, Anntav REAL, Rainco REAL, Snowco REAL,
  Snowmf REAL, Dwrl REAL, Albedo REAL, Zmet REAL, Rgwflow REAL, Rinten REAL, Layerd REAL,
  Draindep REAL, Space REAL, Phi REAL, macptill REAL, macdtill REAL, HalfRain REAL,
  HalfCrus REAL, CrustSta REAL, KsmTille REAL, Dummy REAL, NTill INTEGER, ksmseal REAL,
  xmporseal REAL, znseal REAL, gammaseal REAL, gammatill REAL);
CREATE TABLE [Site()] (R_ID INTEGER, till_day INTEGER, till_int REAL, till_lay INTEGER,
  t_ascale REAL, TillCons REAL);
CREATE TABLE [Solute] (R_ID INTEGER, [Pesticide name] TEXT, Diff REAL, Dv REAL, Pmax REAL,
  Fstar REAL, Zmix REAL, Conc REAL, Genkd REAL, Vref REAL, Settle REAL, Filtermi REAL,
  Refilter REAL, Replen REAL, Pf1 REAL, Pf2 REAL, frack REAL, gravit REAL, sorp_rate REAL,
  frac_eq REAL, Fracmac REAL, Candeg REAL, Fext REAL, Zkdpc REAL, Expb REAL, Tresp REAL,
  Tref REAL, FConvert REAL);
CREATE TABLE [Solute()] (R_ID INTEGER, Layer_no INTEGER, Fmobile REAL, Aexc REAL, Psexc REAL,
  Alpha REAL, Freund REAL, Zkd REAL, Degmil REAL, Degmal REAL, Degmis REAL, Degmas REAL);
CREATE TABLE [Chapar] (R_ID INTEGER);
CREATE TABLE [Output] (R_ID INTEGER, Var TEXT, [Group] TEXT, Selected INTEGER, Enabled INTEGER);
CREATE TABLE [Output()] ([Output()ID] INTEGER PRIMARY KEY AUTOINCREMENT, R_ID INTEGER, Var TEXT,
  [Group] TEXT, First_Layer INTEGER, Last_Layer INTEGER, Selected INTEGER, Enabled INTEGER);
CREATE TABLE [OutputLayers] ([Output()ID] INTEGER, LayerNO INTEGER, Selected INTEGER);
