-- Blank local cache of the Cimera client: an SQLite file reached through ODBC, the stand-in
-- for the Access file LocalCache.mdb. LocalCache makes its blank copy from this script, run
-- one statement at a time (split at each semicolon, so none may stand in a comment).
-- LCA holds one row per DBID and object ID with the serialized object text.
-- LCC holds one cache level per DBID.
CREATE TABLE LCA (
    LCADBID VARCHAR(50) NOT NULL,
    LCAObjID VARCHAR(50) NOT NULL,
    LCASerializedObject TEXT NOT NULL,
    PRIMARY KEY (LCADBID, LCAObjID)
);

CREATE TABLE LCC (
    LCCDBID VARCHAR(50) NOT NULL PRIMARY KEY,
    LCCCacheLevel INTEGER NOT NULL
);
