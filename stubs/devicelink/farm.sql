-- Stand-in schema of the device's farm database: the tables that ManagedClass empties, fills and
-- reads, in their plainest form. The device's own application makes the real ones.
-- The ind* tables take the update file's lines.
CREATE TABLE indakt (id int, txt nvarchar(255));
CREATE TABLE indhaend (id int, txt nvarchar(255));
CREATE TABLE indpmfod (id int, txt nvarchar(255));
CREATE TABLE indbeh (id int, txt nvarchar(255));
CREATE TABLE indsjukd (id int, txt nvarchar(255));
-- The imp* tables hold what was registered on the device, which UppdatePDA reads into XML files.
CREATE TABLE impkalvn (idfodid nvarchar(20), dahand datetime, KDKOENKALV int, IDONRKALV int, IDLOPNRKLV int,
    KDFLOSS int, KDANVKALV int, BENAMNKALV nvarchar(50), RAS int);
CREATE TABLE imputg (idfodid nvarchar(20), dahand datetime, kdhaendtyp int, kdutgh int, kdutgb1 int, kdutgb2 int,
    kopsenr int);
CREATE TABLE impink (idfodid nvarchar(20), dahand datetime, dafod datetime, kdkoen int, idlopnr int, idkontsiff int,
    kdras int, benamn nvarchar(50), laktnr int, seljsenr int);
CREATE TABLE impinsbet (idfodid nvarchar(20), dahand datetime, kdhandtyp int, fadsemid nvarchar(20), kodnr nvarchar(20),
    faddfopnr int, idfodidfad nvarchar(20), bullkdras int, fadstmbnr int, dainsbet datetime, dabetpsl datetime,
    kdbrunst int, kdfirstdate int, kddrstat int, betjm int);
CREATE TABLE impsinsj (idfodid nvarchar(20), dahand datetime, kdhaendtyp int, kddiagn int);
CREATE TABLE impbrfobpl (idfodid nvarchar(20), dahand datetime, kdbromf int, brcmkg int);
CREATE TABLE implsb (idfodid nvarchar(20), dahand datetime, iddiagkod nvarchar(20), idlakkod nvarchar(20), idkarensk int,
    idkarensm int, antbedagar int, karenssdag datetime, karensfdag datetime, namnvet nvarchar(50), namnbeh nvarchar(50),
    iddos nvarchar(50));
