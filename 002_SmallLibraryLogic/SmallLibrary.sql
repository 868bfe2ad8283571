-- The SmallLibrary database (PostgreSQL): its tables, seed titles, and one function for each
-- procedure that DataAccess calls. A function has the parameters of its SqlCommand without the @,
-- an OUT "RETURN_VALUE" with the procedure's code, an OUT column for each output parameter and,
-- where the page reads XML, an OUT "XML" holding one root element. The codes are RETURN_* of
-- Constants.vb and SmallLibraryError: 1001 duplicate name, 1002 unknown patron, 1003 unknown title,
-- 1004 unknown volume or none to hand, 1005 unknown name, 1006 HasCopy, 1007 AlreadyHasHold,
-- 1008 LimitExceeded.

CREATE TABLE patron (id serial PRIMARY KEY, name varchar(100) NOT NULL UNIQUE, email varchar(100) NOT NULL);
CREATE TABLE title (id serial PRIMARY KEY, title varchar(100) NOT NULL, author varchar(100) NOT NULL);
-- A volume is one copy of a title.
CREATE TABLE volume (id serial PRIMARY KEY, title_id integer NOT NULL REFERENCES title);
CREATE TABLE loan (id serial PRIMARY KEY, patron_id integer NOT NULL REFERENCES patron,
    volume_id integer NOT NULL REFERENCES volume, due date NOT NULL DEFAULT current_date + 14, returned timestamp);
CREATE TABLE hold (id serial PRIMARY KEY, patron_id integer NOT NULL REFERENCES patron,
    title_id integer NOT NULL REFERENCES title, ended timestamp);

INSERT INTO title (title, author) VALUES
    ('Emma', 'Jane Austen'), ('Moby-Dick', 'Herman Melville'), ('Middlemarch', 'George Eliot'),
    ('Great Expectations', 'Charles Dickens'), ('Walden', 'Henry David Thoreau'), ('Dracula', 'Bram Stoker');
INSERT INTO volume (title_id) VALUES (1), (1), (2), (3), (3), (4), (5), (6);

CREATE VIEW on_loan AS
    SELECT loan.*, volume.title_id FROM loan JOIN volume ON volume.id = loan.volume_id WHERE returned IS NULL;
CREATE VIEW shelf AS
    SELECT * FROM volume WHERE id NOT IN (SELECT volume_id FROM on_loan);

-- The loans and open holds of a patron, which may not pass 5.
CREATE FUNCTION borrowed(patron integer) RETURNS bigint LANGUAGE sql AS $$
    SELECT (SELECT count(*) FROM on_loan WHERE patron_id = patron)
         + (SELECT count(*) FROM hold WHERE patron_id = patron AND ended IS NULL)
$$;

CREATE FUNCTION "GetPatronId"("Name" text, OUT "Id" integer, OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
BEGIN
    SELECT id INTO "Id" FROM patron WHERE name = "Name";
    "RETURN_VALUE" := CASE WHEN FOUND THEN 0 ELSE 1005 END;
END $$;

CREATE FUNCTION "InsertPatron"("Name" text, "Email" text, OUT "PatronId" integer, OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
BEGIN
    "RETURN_VALUE" := CASE WHEN EXISTS (SELECT FROM patron WHERE name = "Name") THEN 1001 ELSE 0 END;
    IF "RETURN_VALUE" = 0 THEN
        INSERT INTO patron (name, email) VALUES ("Name", "Email") RETURNING id INTO "PatronId";
    END IF;
END $$;

CREATE FUNCTION "GetPatron"("PatronId" integer, OUT "XML" text, OUT "RETURN_VALUE" integer) LANGUAGE sql AS $$
    SELECT xmlelement(name "Patrons", xmlagg(xmlelement(name "Patron", xmlforest(id AS "Id", name AS "Name", email AS "Email"))))::text,
        CASE WHEN count(*) > 0 THEN 0 ELSE 1002 END
    FROM patron WHERE id = "PatronId"
$$;

CREATE FUNCTION "UpdateEmail"("PatronId" integer, "Email" text, OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE patron SET email = "Email" WHERE id = "PatronId";
    "RETURN_VALUE" := CASE WHEN FOUND THEN 0 ELSE 1002 END;
END $$;

-- Every title with its author and how many of its copies are on the shelf.
CREATE FUNCTION "GetCollection"(OUT "XML" text, OUT "RETURN_VALUE" integer) LANGUAGE sql AS $$
    SELECT xmlelement(name "Collection", xmlagg(xmlelement(name "Book", xmlforest(id AS "Id", title AS "Title", author AS "Author",
        (SELECT count(*) FROM shelf WHERE title_id = title.id) AS "Available")) ORDER BY id))::text, 0
    FROM title
$$;

-- A title and a copy of it on the shelf.
CREATE FUNCTION "GetTitle"("PatronId" integer, "TitleId" integer, OUT "VolumeId" integer, OUT "XML" text, OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
BEGIN
    SELECT min(id) INTO "VolumeId" FROM shelf WHERE title_id = "TitleId";
    "RETURN_VALUE" := CASE WHEN NOT EXISTS (SELECT FROM patron WHERE id = "PatronId") THEN 1002
        WHEN NOT EXISTS (SELECT FROM title WHERE id = "TitleId") THEN 1003
        WHEN "VolumeId" IS NULL THEN 1004 ELSE 0 END;
    SELECT xmlelement(name "Books", xmlagg(xmlelement(name "Book", xmlforest(id AS "Id", title AS "Title", author AS "Author", "VolumeId" AS "VolumeId"))))::text
    INTO "XML" FROM title WHERE id = "TitleId" AND "RETURN_VALUE" = 0;
END $$;

-- A loan of 14 days; the patron's own hold on the title ends with it.
CREATE FUNCTION "CheckOut"("PatronId" integer, "VolumeId" integer, OUT "LoanId" integer, OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
DECLARE
    book integer := (SELECT title_id FROM shelf WHERE id = "VolumeId");
BEGIN
    "RETURN_VALUE" := CASE WHEN NOT EXISTS (SELECT FROM patron WHERE id = "PatronId") THEN 1002
        WHEN book IS NULL THEN 1004
        WHEN EXISTS (SELECT FROM on_loan WHERE patron_id = "PatronId" AND title_id = book) THEN 1006
        WHEN borrowed("PatronId") - (SELECT count(*) FROM hold WHERE patron_id = "PatronId" AND title_id = book AND ended IS NULL) >= 5 THEN 1008
        ELSE 0 END;
    IF "RETURN_VALUE" = 0 THEN
        UPDATE hold SET ended = now() WHERE patron_id = "PatronId" AND title_id = book AND ended IS NULL;
        INSERT INTO loan (patron_id, volume_id) VALUES ("PatronId", "VolumeId") RETURNING id INTO "LoanId";
    END IF;
END $$;

-- Ends the loan of the volume and returns its title with the oldest open hold on that title and
-- the patron who placed it (0 and 0 when nobody holds it).
CREATE FUNCTION "CheckIn"("VolumeId" integer, OUT "HoldId" integer, OUT "PatronId" integer, OUT "TitleId" integer, OUT "Title" text,
    OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
BEGIN
    UPDATE loan SET returned = now() WHERE volume_id = "VolumeId" AND returned IS NULL;
    IF NOT FOUND THEN
        "RETURN_VALUE" := 1004;
        RETURN;
    END IF;
    SELECT title.id, title.title INTO "TitleId", "Title" FROM title JOIN volume ON volume.title_id = title.id WHERE volume.id = "VolumeId";
    SELECT id, patron_id INTO "HoldId", "PatronId" FROM hold WHERE title_id = "TitleId" AND ended IS NULL ORDER BY id LIMIT 1;
    "HoldId" := coalesce("HoldId", 0);
    "PatronId" := coalesce("PatronId", 0);
    "RETURN_VALUE" := 0;
END $$;

CREATE FUNCTION "ReserveTitle"("PatronId" integer, "TitleId" integer, OUT "RETURN_VALUE" integer) LANGUAGE plpgsql AS $$
BEGIN
    "RETURN_VALUE" := CASE WHEN NOT EXISTS (SELECT FROM patron WHERE id = "PatronId") THEN 1002
        WHEN NOT EXISTS (SELECT FROM title WHERE id = "TitleId") THEN 1003
        WHEN EXISTS (SELECT FROM on_loan WHERE patron_id = "PatronId" AND title_id = "TitleId") THEN 1006
        WHEN EXISTS (SELECT FROM hold WHERE patron_id = "PatronId" AND title_id = "TitleId" AND ended IS NULL) THEN 1007
        WHEN borrowed("PatronId") >= 5 THEN 1008 ELSE 0 END;
    IF "RETURN_VALUE" = 0 THEN
        INSERT INTO hold (patron_id, title_id) VALUES ("PatronId", "TitleId");
    END IF;
END $$;

-- The patron's open loans: the volume, its title, and Overdue 1 once the due date has passed.
CREATE FUNCTION "GetPatronTitles"("PatronId" integer, OUT "XML" text, OUT "RETURN_VALUE" integer) LANGUAGE sql AS $$
    SELECT xmlelement(name "PatronBooks", (SELECT xmlagg(xmlelement(name "Book", xmlforest(on_loan.volume_id AS "Id", title.title AS "Title",
            CASE WHEN due < current_date THEN 1 ELSE 0 END AS "Overdue")) ORDER BY on_loan.id)
        FROM on_loan JOIN title ON title.id = on_loan.title_id WHERE patron_id = "PatronId"))::text,
        CASE WHEN EXISTS (SELECT FROM patron WHERE id = "PatronId") THEN 0 ELSE 1002 END
$$;
