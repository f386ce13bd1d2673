-- A blank LD script file of the current layout, for the DAO stand-in (see Dao.vb):
--   sqlite3 script.mdb < stubs/blank.sql
CREATE TABLE InfoTable (HeadType SHORT, LoopName TEXT, UID LONG, Version TEXT, WaitatEachPoint BIT,
    ReleasedDate DATETIME, NumberofPoints SHORT, ScalingFactor SHORT, ScriptType SHORT);
INSERT INTO InfoTable VALUES (0, 'new', 0, '', 0, '2000-01-01 00:00:00', 0, 100, 0);

CREATE TABLE Variables (ID TEXT, Description TEXT, MinValue LONG, MaxValue LONG, Value LONG, InUse BIT);
INSERT INTO Variables VALUES ('L1', 'none', 0, 10000, 100, 0), ('L2', 'none', 0, 10000, 100, 0),
    ('L3', 'none', 0, 10000, 100, 0), ('L4', 'none', 0, 10000, 100, 0), ('L5', 'none', 0, 10000, 100, 0),
    ('L6', 'none', 0, 10000, 100, 0), ('L7', 'none', 0, 10000, 100, 0), ('L8', 'none', 0, 10000, 100, 0),
    ('L9', 'none', 0, 10000, 100, 0), ('L10', 'none', 0, 10000, 100, 0);

CREATE TABLE LoopTable (SeqNo LONG, RefSel LONG, Mode LONG, x LONG, y LONG, z LONG, Theta LONG,
    ThetaOffset LONG, Round LONG, RotationType LONG, OperationSelection LONG, TearFeed LONG,
    UltrasonicPower LONG, vPercent LONG, aPercent LONG, jPercent LONG, Comment TEXT);

CREATE TABLE SimData (OvertravelBond1 LONG, Bond1X LONG, Bond1Y LONG, Bond1Z LONG, Bond1Theta LONG,
    Bond2X LONG, Bond2Y LONG, Bond2Z LONG, Bond2Theta LONG);
INSERT INTO SimData VALUES (0, 0, 0, 0, 0, 0, 0, 0, 0);
