-- The MUGSHOT database as the programs reach it through the SQL Server stand-in: the objects
-- table, and one function for each procedure that clsPMObjectDB and frmMain call. The stand-in runs
-- a call of F as SELECT * FROM F(...): a first column ret is the return status, the other columns
-- fill each output or in-out slot in order (or, in a call with none, are its rows), and a slot sent
-- output-only is left out of the call (so an in-out slot that is sometimes output-only has a
-- DEFAULT). Loading this file again does no harm.

CREATE TABLE IF NOT EXISTS objects (
    "State" bigserial UNIQUE,
    "O_ID" text PRIMARY KEY,
    "Site" text, "UserName" text,
    "D_ID" text, "R_ID" text, "F_ID" text, "FI_ID" text, "B_ID" text,
    "Blob" bytea,
    "ObjectTypeCode" text, "ObjectStatusCode" text, "ImportTypeCode" text, "ImportMethodCode" text,
    "CompressionCode" text, "ObjectFormatCode" text, "DisplayRotation" int,
    "Identifier" text, "Description" text, "Narrative" text, "Latitude" text, "Longitude" text,
    "Parent_O_ID" text, "Full_O_ID" text, "ThumbnailType_ID" text,
    "FirstEyeX" int, "FirstEyeY" int, "SecondEyeX" int, "SecondEyeY" int,
    -- Review: New, Verified, Rejected, RejectedFinal or Recheck.
    "ReviewState" text NOT NULL DEFAULT 'New', "RejectReason" text,
    "Deleted" int NOT NULL DEFAULT 0
);

-- The text columns that the view lookups list.
CREATE OR REPLACE VIEW object_views AS
    SELECT "O_ID", "D_ID", "R_ID", "FI_ID", "ObjectTypeCode", "ObjectFormatCode", "ImportTypeCode",
           "DisplayRotation", "Identifier", "Description", "Full_O_ID", "ReviewState", "Deleted", "State"
    FROM objects;

-- Stores one object. A new O_ID is made when none is given, and a new Identifier likewise. An
-- object whose bytes stay elsewhere under B_ID gets an empty Blob, which DB reads back as no bytes.
CREATE OR REPLACE FUNCTION objects_add(site text, usr text, d text, r text, f text, fi text, b text,
    img bytea, typ text, status text, imptype text, impmethod text, compr text, fmt text, rot text,
    ident text, descr text, narr text, lat text, lon text, parent text, full_oid text, thumbtype text,
    eyes int[], oid text, OUT new_oid text, OUT new_ident text) LANGUAGE plpgsql AS $$
DECLARE st bigint := nextval(pg_get_serial_sequence('objects', 'State'));
BEGIN
    new_oid := COALESCE(NULLIF(oid, ''), upper(gen_random_uuid()::text));
    new_ident := COALESCE(NULLIF(ident, ''), 'OBJ' || st);
    INSERT INTO objects ("State", "O_ID", "Site", "UserName", "D_ID", "R_ID", "F_ID", "FI_ID", "B_ID",
        "Blob", "ObjectTypeCode", "ObjectStatusCode", "ImportTypeCode", "ImportMethodCode",
        "CompressionCode", "ObjectFormatCode", "DisplayRotation", "Identifier", "Description",
        "Narrative", "Latitude", "Longitude", "Parent_O_ID", "Full_O_ID", "ThumbnailType_ID",
        "FirstEyeX", "FirstEyeY", "SecondEyeX", "SecondEyeY")
    VALUES (st, new_oid, site, usr, d, r, f, fi, b, COALESCE(img, ''), typ, status, imptype, impmethod, compr, fmt,
        NULLIF(rot, '')::int, new_ident, descr, narr, lat, lon, parent, NULLIF(full_oid, ''), thumbtype,
        eyes[1], eyes[2], eyes[3], eyes[4]);
END $$;

CREATE OR REPLACE FUNCTION ObjectsInsert(OUT ret int, site text, usr text, d text, r text, f text, fi text,
    img bytea, typ text, status text, imptype text, impmethod text, compr text, fmt text, rot text,
    INOUT ident text, descr text, narr text, lat text, lon text, parent text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT 0, a.new_ident, a.new_oid FROM objects_add(site, usr, d, r, f, fi, NULL, img, typ, status,
        imptype, impmethod, compr, fmt, rot, ident, descr, narr, lat, lon, parent, NULL, NULL, NULL, oid) a $$;

-- InsertEx: the same with the four eye coordinates.
CREATE OR REPLACE FUNCTION ObjectsInsert(OUT ret int, site text, usr text, d text, r text, f text, fi text,
    img bytea, typ text, status text, imptype text, impmethod text, compr text, fmt text, rot text,
    INOUT ident text, descr text, narr text, lat text, lon text, parent text, eye1x text, eye1y text,
    eye2x text, eye2y text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT 0, a.new_ident, a.new_oid FROM objects_add(site, usr, d, r, f, fi, NULL, img, typ, status,
        imptype, impmethod, compr, fmt, rot, ident, descr, narr, lat, lon, parent, NULL, NULL,
        ARRAY[eye1x::int, eye1y::int, eye2x::int, eye2y::int], oid) a $$;

CREATE OR REPLACE FUNCTION ObjectsInsertB_ID(OUT ret int, site text, usr text, d text, r text, f text,
    fi text, b text, typ text, status text, imptype text, impmethod text, compr text, fmt text, rot text,
    INOUT ident text, descr text, narr text, lat text, lon text, parent text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT 0, a.new_ident, a.new_oid FROM objects_add(site, usr, d, r, f, fi, b, NULL, typ, status,
        imptype, impmethod, compr, fmt, rot, ident, descr, narr, lat, lon, parent, NULL, NULL, NULL, oid) a $$;

CREATE OR REPLACE FUNCTION ObjectsThumbnailInsert(OUT ret int, site text, usr text, d text, r text, f text,
    fi text, img bytea, typ text, imptype text, impmethod text, compr text, fmt text, rot text,
    INOUT ident text, full_oid text, thumbtype text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT 0, a.new_ident, a.new_oid FROM objects_add(site, usr, d, r, f, fi, NULL, img, typ, NULL,
        imptype, impmethod, compr, fmt, rot, ident, NULL, NULL, NULL, NULL, NULL, full_oid, thumbtype, NULL, oid) a $$;

CREATE OR REPLACE FUNCTION ObjectsThumbnailInsertB_ID(OUT ret int, site text, usr text, d text, r text,
    f text, fi text, b text, typ text, imptype text, impmethod text, compr text, fmt text, rot text,
    INOUT ident text, full_oid text, thumbtype text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT 0, a.new_ident, a.new_oid FROM objects_add(site, usr, d, r, f, fi, b, NULL, typ, NULL,
        imptype, impmethod, compr, fmt, rot, ident, NULL, NULL, NULL, NULL, NULL, full_oid, thumbtype, NULL, oid) a $$;

-- An object that belongs to no record: no D_ID, R_ID, F_ID or FI_ID.
CREATE OR REPLACE FUNCTION ObjectsInsertLl(OUT ret int, site text, usr text, img bytea, typ text,
    status text, imptype text, impmethod text, compr text, fmt text, rot text, INOUT ident text,
    descr text, narr text, lat text, lon text, parent text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT 0, a.new_ident, a.new_oid FROM objects_add(site, usr, NULL, NULL, NULL, NULL, NULL, img, typ,
        status, imptype, impmethod, compr, fmt, rot, ident, descr, narr, lat, lon, parent, NULL, NULL, NULL, oid) a $$;

CREATE OR REPLACE FUNCTION ObjectsInsertLlNoSecurity(OUT ret int, site text, usr text, img bytea, typ text,
    status text, imptype text, impmethod text, compr text, fmt text, rot text, INOUT ident text,
    descr text, narr text, lat text, lon text, parent text, INOUT oid text DEFAULT NULL)
LANGUAGE sql AS $$
    SELECT r.ret, r.ident, r.oid FROM ObjectsInsertLl(site, usr, img, typ, status, imptype, impmethod,
        compr, fmt, rot, ident, descr, narr, lat, lon, parent, oid) r $$;

CREATE OR REPLACE FUNCTION ObjectsReplace(OUT ret int, oid text, img bytea) LANGUAGE sql AS $$
    UPDATE objects SET "Blob" = img WHERE "O_ID" = oid;
    SELECT 0 $$;

CREATE OR REPLACE FUNCTION ObjectsUpdateBID(OUT ret int, oid text, b text) LANGUAGE sql AS $$
    UPDATE objects SET "B_ID" = b WHERE "O_ID" = oid;
    SELECT 0 $$;

-- UpdateAll sets every field as given; Update changes only the fields given a value.
CREATE OR REPLACE FUNCTION ObjectsUpdateAll(OUT ret int, site text, usr text, oid text, d text, r text,
    f text, fi text, typ text, status text, imptype text, impmethod text, compr text, fmt text, rot text,
    ident text, descr text, narr text, lat text, lon text, parent text) LANGUAGE sql AS $$
    UPDATE objects SET "Site" = site, "UserName" = usr, "D_ID" = d, "R_ID" = r, "F_ID" = f, "FI_ID" = fi,
        "ObjectTypeCode" = typ, "ObjectStatusCode" = status, "ImportTypeCode" = imptype,
        "ImportMethodCode" = impmethod, "CompressionCode" = compr, "ObjectFormatCode" = fmt,
        "DisplayRotation" = NULLIF(rot, '')::int, "Identifier" = ident, "Description" = descr,
        "Narrative" = narr, "Latitude" = lat, "Longitude" = lon, "Parent_O_ID" = parent
    WHERE "O_ID" = oid;
    SELECT 0 $$;

CREATE OR REPLACE FUNCTION ObjectsUpdate(OUT ret int, site text, usr text, oid text, d text, r text,
    f text, fi text, typ text, status text, imptype text, impmethod text, compr text, fmt text, rot text,
    ident text, descr text, narr text, lat text, lon text, parent text) LANGUAGE sql AS $$
    UPDATE objects SET "Site" = site, "UserName" = usr, "D_ID" = COALESCE(NULLIF(d, ''), "D_ID"),
        "R_ID" = COALESCE(NULLIF(r, ''), "R_ID"), "F_ID" = COALESCE(NULLIF(f, ''), "F_ID"),
        "FI_ID" = COALESCE(NULLIF(fi, ''), "FI_ID"),
        "ObjectTypeCode" = COALESCE(NULLIF(typ, ''), "ObjectTypeCode"),
        "ObjectStatusCode" = COALESCE(NULLIF(status, ''), "ObjectStatusCode"),
        "ImportTypeCode" = COALESCE(NULLIF(imptype, ''), "ImportTypeCode"),
        "ImportMethodCode" = COALESCE(NULLIF(impmethod, ''), "ImportMethodCode"),
        "CompressionCode" = COALESCE(NULLIF(compr, ''), "CompressionCode"),
        "ObjectFormatCode" = COALESCE(NULLIF(fmt, ''), "ObjectFormatCode"),
        "DisplayRotation" = COALESCE(NULLIF(rot, '')::int, "DisplayRotation"),
        "Identifier" = COALESCE(NULLIF(ident, ''), "Identifier"),
        "Description" = COALESCE(NULLIF(descr, ''), "Description"),
        "Narrative" = COALESCE(NULLIF(narr, ''), "Narrative"),
        "Latitude" = COALESCE(NULLIF(lat, ''), "Latitude"),
        "Longitude" = COALESCE(NULLIF(lon, ''), "Longitude"),
        "Parent_O_ID" = COALESCE(NULLIF(parent, ''), "Parent_O_ID")
    WHERE "O_ID" = oid;
    SELECT 0 $$;

-- Delete marks the object deleted, DeleteEx sets the mark as given (0 undeletes), and
-- PhysicalDelete removes the row.
CREATE OR REPLACE FUNCTION ObjectsDelete(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    UPDATE objects SET "Deleted" = 1 WHERE "O_ID" = oid;
    SELECT 0 $$;

CREATE OR REPLACE FUNCTION ObjectsDeleteEx(OUT ret int, site text, usr text, oid text, deleted text)
LANGUAGE sql AS $$
    UPDATE objects SET "Deleted" = deleted::int WHERE "O_ID" = oid;
    SELECT 0 $$;

CREATE OR REPLACE FUNCTION ObjectsPhysicalDelete(oid text) RETURNS int LANGUAGE sql AS $$
    DELETE FROM objects WHERE "O_ID" = oid;
    SELECT 0 $$;

-- Row lookups. Retrieve gives the object whole, RetrieveD even once deleted, RetrieveS only the
-- short form of an object that has bytes, RetrieveSF the same within the record Top_R_ID.
CREATE OR REPLACE FUNCTION ObjectsRetrieve(site text, usr text, oid text) RETURNS SETOF objects
LANGUAGE sql AS $$ SELECT * FROM objects WHERE "O_ID" = oid AND "Deleted" = 0 $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveD(site text, usr text, oid text) RETURNS SETOF objects
LANGUAGE sql AS $$ SELECT * FROM objects WHERE "O_ID" = oid $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveS(site text, usr text, oid text)
RETURNS TABLE ("O_ID" text, "ObjectFormatCode" text, "DisplayRotation" int, "Blob" bytea) LANGUAGE sql AS $$
    SELECT o."O_ID", o."ObjectFormatCode", o."DisplayRotation", o."Blob" FROM objects o
    WHERE o."O_ID" = oid AND o."Deleted" = 0 AND octet_length(o."Blob") > 0 $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveSF(site text, usr text, top_r text, oid text)
RETURNS TABLE ("O_ID" text, "ObjectFormatCode" text, "DisplayRotation" int, "Blob" bytea) LANGUAGE sql AS $$
    SELECT s.* FROM ObjectsRetrieveS(site, usr, oid) s JOIN objects o USING ("O_ID") WHERE o."R_ID" = top_r $$;

-- Thumbnails: RetFullOID gives those of one full image, RetrieveAll the full image and them.
CREATE OR REPLACE FUNCTION ObjectsThumbnailRetFullOID(site text, usr text, full_oid text) RETURNS SETOF objects
LANGUAGE sql AS $$ SELECT * FROM objects WHERE "Full_O_ID" = full_oid AND "Deleted" = 0 ORDER BY "State" $$;

CREATE OR REPLACE FUNCTION ObjectsThumbnailRetrieveAll(site text, usr text, full_oid text) RETURNS SETOF objects
LANGUAGE sql AS $$
    SELECT * FROM objects WHERE (full_oid IN ("O_ID", "Full_O_ID")) AND "Deleted" = 0 ORDER BY "State" $$;

-- View lookups, text only: by FI_ID, by record, the record's full images, the record with its
-- deleted objects, and the record's captured objects (ImportTypeCode CAPTURE).
CREATE OR REPLACE FUNCTION ObjectsRetrieveViewsSR(site text, usr text, fi text) RETURNS SETOF object_views
LANGUAGE sql AS $$ SELECT * FROM object_views WHERE "FI_ID" = fi AND "Deleted" = 0 ORDER BY "State" $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveRecordViewsSR(site text, usr text, d text, r text)
RETURNS SETOF object_views LANGUAGE sql AS $$
    SELECT * FROM object_views WHERE "D_ID" = d AND "R_ID" = r AND "Deleted" = 0 ORDER BY "State" $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveRecViewsSRF(site text, usr text, d text, r text)
RETURNS SETOF object_views LANGUAGE sql AS $$
    SELECT * FROM ObjectsRetrieveRecordViewsSR(site, usr, d, r) WHERE "Full_O_ID" IS NULL $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveRecordViews(site text, usr text, d text, r text)
RETURNS SETOF object_views LANGUAGE sql AS $$
    SELECT * FROM object_views WHERE "D_ID" = d AND "R_ID" = r ORDER BY "State" $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveCaptureViewsSR(site text, usr text, d text, r text)
RETURNS SETOF object_views LANGUAGE sql AS $$
    SELECT * FROM ObjectsRetrieveRecordViewsSR(site, usr, d, r) WHERE upper("ImportTypeCode") = 'CAPTURE' $$;

-- Rejected objects of a D_ID, to be taken again.
CREATE OR REPLACE FUNCTION ObjectsRetake(d text)
RETURNS TABLE ("O_ID" text, "R_ID" text, "Identifier" text, "RejectReason" text) LANGUAGE sql AS $$
    SELECT o."O_ID", o."R_ID", o."Identifier", o."RejectReason" FROM objects o
    WHERE o."D_ID" = d AND o."ReviewState" IN ('Rejected', 'RejectedFinal') AND o."Deleted" = 0 ORDER BY o."State" $$;

CREATE OR REPLACE FUNCTION ObjectFacePositionRetBy_O_ID(oid text)
RETURNS TABLE ("FirstEyeX" int, "FirstEyeY" int, "SecondEyeX" int, "SecondEyeY" int) LANGUAGE sql AS $$
    SELECT o."FirstEyeX", o."FirstEyeY", o."SecondEyeX", o."SecondEyeY" FROM objects o WHERE o."O_ID" = oid $$;

-- One row for each field of the object that holds a value.
CREATE OR REPLACE FUNCTION ObjectsRetrieveFieldInfo(oid text) RETURNS TABLE ("Field" text, "Value" text)
LANGUAGE sql AS $$
    SELECT f.key, f.value FROM objects o, jsonb_each_text(to_jsonb(o) - 'Blob') f
    WHERE o."O_ID" = oid AND f.value IS NOT NULL ORDER BY f.key $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveR_ID(OUT ret int, oid text, OUT r text) LANGUAGE sql AS $$
    SELECT 0, (SELECT "R_ID" FROM objects WHERE "O_ID" = oid) $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveR_ID_D_ID(OUT ret int, oid text, OUT r text, OUT d text) LANGUAGE sql AS $$
    SELECT 0, o."R_ID", o."D_ID" FROM (SELECT 1) one LEFT JOIN objects o ON o."O_ID" = oid $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveBlobSize(oid text, OUT blob_size bigint) LANGUAGE sql AS $$
    SELECT octet_length("Blob")::bigint FROM objects WHERE "O_ID" = oid $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveLargestState(OUT ret int, OUT state bigint) LANGUAGE sql AS $$
    SELECT 0, COALESCE(max("State"), 0) FROM objects $$;

-- Review.
CREATE OR REPLACE FUNCTION objects_review(oid text, new_state text, reason text DEFAULT NULL)
RETURNS int LANGUAGE sql AS $$
    UPDATE objects SET "ReviewState" = new_state, "RejectReason" = COALESCE(reason, "RejectReason")
    WHERE "O_ID" = oid;
    SELECT 0 $$;

CREATE OR REPLACE FUNCTION ObjectsVerify(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    SELECT objects_review(oid, 'Verified') $$;
CREATE OR REPLACE FUNCTION ObjectsUnVerify(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    SELECT objects_review(oid, 'New') $$;
CREATE OR REPLACE FUNCTION ObjectsReject(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    SELECT objects_review(oid, 'Rejected') $$;
CREATE OR REPLACE FUNCTION ObjectsRejectEx(OUT ret int, site text, usr text, oid text, reason text)
LANGUAGE sql AS $$ SELECT objects_review(oid, 'Rejected', reason) $$;
CREATE OR REPLACE FUNCTION ObjectsRejectFinal(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    SELECT objects_review(oid, 'RejectedFinal') $$;
-- A final rejection goes back to be checked again, or is taken back to a plain rejection.
CREATE OR REPLACE FUNCTION ObjectsRecheckFinal(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    SELECT objects_review(oid, 'Recheck') $$;
CREATE OR REPLACE FUNCTION ObjectsRemoveFinal(OUT ret int, site text, usr text, oid text) LANGUAGE sql AS $$
    SELECT objects_review(oid, 'Rejected') $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveVerified(OUT ret int, oid text, OUT verified int) LANGUAGE sql AS $$
    SELECT 0, COALESCE((SELECT ("ReviewState" = 'Verified')::int FROM objects WHERE "O_ID" = oid), 0) $$;

-- State lookups: the first live object after cur, in state order, of the D_ID (any D_ID when d is
-- NULL) and of one category. Face fronts have ObjectTypeCode FACEFRONT, fingerprints one of the
-- ten finger codes (their WSQ copy is a child with ObjectFormatCode WSQ), and full images (face
-- fronts among them) are those that are no thumbnail.
CREATE OR REPLACE FUNCTION objects_next(cur text, d text, category text) RETURNS SETOF objects
LANGUAGE sql AS $$
    SELECT * FROM objects o
    WHERE o."State" > COALESCE(NULLIF(cur, '')::bigint, 0) AND (d IS NULL OR o."D_ID" = d) AND o."Deleted" = 0
      AND CASE category
          WHEN 'face' THEN upper(o."ObjectTypeCode") = 'FACEFRONT' AND o."Full_O_ID" IS NULL
          WHEN 'fp' THEN upper(o."ObjectTypeCode") IN ('RT', 'RI', 'RM', 'RR', 'RL', 'LT', 'LI', 'LM', 'LR', 'LL')
                         AND upper(COALESCE(o."ObjectFormatCode", '')) <> 'WSQ'
          WHEN 'full' THEN o."Full_O_ID" IS NULL
          WHEN 'full unverified' THEN o."Full_O_ID" IS NULL AND o."ReviewState" = 'New'
          WHEN 'full unverified ex' THEN o."Full_O_ID" IS NULL AND o."ReviewState" IN ('New', 'Recheck')
          WHEN 'full reject final' THEN o."Full_O_ID" IS NULL AND o."ReviewState" = 'RejectedFinal'
          ELSE true END
    ORDER BY o."State" LIMIT 1 $$;

CREATE OR REPLACE FUNCTION objects_wsq(oid text) RETURNS text LANGUAGE sql AS $$
    SELECT "O_ID" FROM objects WHERE "Parent_O_ID" = oid AND upper("ObjectFormatCode") = 'WSQ' AND "Deleted" = 0
    ORDER BY "State" LIMIT 1 $$;

CREATE OR REPLACE FUNCTION ObjectsRetrieveByState(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'any') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetByFaceFrontState(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'face') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetMByFaceFrontState(OUT ret int, cur text, OUT new_state bigint, OUT oid text, OUT d text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID", n."D_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, NULL, 'face') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetrieveByFullState(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'full') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetFullUnVerifedBySta(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'full unverified') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetFullUnVerifedByStaEx(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'full unverified ex') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetFullRejectFinalBySta(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text)
LANGUAGE sql AS $$ SELECT 0, n."State", n."O_ID" FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'full reject final') n ON true $$;
CREATE OR REPLACE FUNCTION ObjectsRetrieveByFPState(OUT ret int, cur text, d text, OUT new_state bigint, OUT oid text, OUT wsq_oid text)
LANGUAGE sql AS $$
    SELECT 0, n."State", n."O_ID", objects_wsq(n."O_ID") FROM (SELECT 1) one LEFT JOIN objects_next(cur, d, 'fp') n ON true $$;

-- The next record with fingerprints after cur: its largest fingerprint state, and each finger's
-- O_ID and WSQ O_ID.
CREATE OR REPLACE FUNCTION ObjectsRetrieveAllByFPState(OUT ret int, cur text, d text, OUT new_state bigint,
    OUT rt text, OUT rt_wsq text, OUT ri text, OUT ri_wsq text, OUT rm text, OUT rm_wsq text,
    OUT rr text, OUT rr_wsq text, OUT rl text, OUT rl_wsq text, OUT lt text, OUT lt_wsq text,
    OUT li text, OUT li_wsq text, OUT lm text, OUT lm_wsq text, OUT lr text, OUT lr_wsq text,
    OUT ll text, OUT ll_wsq text) LANGUAGE plpgsql AS $$
DECLARE
    first objects;
    finger text;
    prints text[] := '{}';
BEGIN
    ret := 0;
    SELECT * INTO first FROM objects_next(cur, d, 'fp');
    IF first."O_ID" IS NULL THEN
        RETURN;
    END IF;
    FOREACH finger IN ARRAY ARRAY['RT', 'RI', 'RM', 'RR', 'RL', 'LT', 'LI', 'LM', 'LR', 'LL'] LOOP
        prints := prints || (SELECT o."O_ID" FROM objects o WHERE o."D_ID" = first."D_ID" AND o."R_ID" = first."R_ID"
                             AND upper(o."ObjectTypeCode") = finger AND upper(COALESCE(o."ObjectFormatCode", '')) <> 'WSQ'
                             AND o."Deleted" = 0 ORDER BY o."State" DESC LIMIT 1);
    END LOOP;
    SELECT max(o."State") INTO new_state FROM objects o WHERE o."O_ID" = ANY (prints);
    rt := prints[1]; ri := prints[2]; rm := prints[3]; rr := prints[4]; rl := prints[5];
    lt := prints[6]; li := prints[7]; lm := prints[8]; lr := prints[9]; ll := prints[10];
    rt_wsq := objects_wsq(rt); ri_wsq := objects_wsq(ri); rm_wsq := objects_wsq(rm); rr_wsq := objects_wsq(rr);
    rl_wsq := objects_wsq(rl); lt_wsq := objects_wsq(lt); li_wsq := objects_wsq(li); lm_wsq := objects_wsq(lm);
    lr_wsq := objects_wsq(lr); ll_wsq := objects_wsq(ll);
END $$;

-- The .ini's StoredProcedure for R1SmtUpgradeUtility: the next object of the D_ID after the
-- current record whose state, modulo the import process count, is this process's modulus.
CREATE OR REPLACE FUNCTION ObjectsRetrieveNextForUpgrade(OUT ret int, cur text, d text, process_count text,
    modulus text, OUT next_record bigint, OUT oid text) LANGUAGE sql AS $$
    SELECT 0, o."State", o."O_ID" FROM (SELECT 1) one LEFT JOIN LATERAL (
        SELECT "State", "O_ID" FROM objects
        WHERE "D_ID" = d AND "State" > cur::bigint AND "Deleted" = 0 AND "State" % process_count::int = modulus::int
        ORDER BY "State" LIMIT 1) o ON true $$;

-- What R1SmtUpgradeUtility stores through SqlClient: each object's new template, and the images
-- that gave none.
CREATE TABLE IF NOT EXISTS smt_templates ("O_ID" text PRIMARY KEY, "D_ID" text, "Template" bytea, "TemplateSize" int);
CREATE TABLE IF NOT EXISTS smt_enroll_errors ("SmtType" int, "D_ID" text, "O_ID" text, "ErrText" text,
    "Logged" timestamptz NOT NULL DEFAULT now());

CREATE OR REPLACE FUNCTION ROC_SMT_ImportTemplate_Upgrade(tmpl bytea, size int, oid text, d text) RETURNS void
LANGUAGE sql AS $$
    INSERT INTO smt_templates VALUES (oid, d, tmpl, size)
    ON CONFLICT ("O_ID") DO UPDATE SET "D_ID" = d, "Template" = tmpl, "TemplateSize" = size $$;

CREATE OR REPLACE FUNCTION SmtEnrollLogError(smt_type int, d text, oid text, err_text text) RETURNS void
LANGUAGE sql AS $$ INSERT INTO smt_enroll_errors ("SmtType", "D_ID", "O_ID", "ErrText") VALUES (smt_type, d, oid, err_text) $$;
