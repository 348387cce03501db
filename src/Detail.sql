-- The database "Detail" of the back office, as PostgreSQL: the tables that the LINQ to SQL
-- classes map, the tables that the procedures write, and the procedures that
-- dcCCBrironexDataContext calls (as functions: an OUTPUT parameter is an INOUT one; text is cut to
-- the length of the procedure's parameter, as SQL Server does).
CREATE SCHEMA dbo;

CREATE TABLE dbo.Version (nom varchar(40) PRIMARY KEY, version text NOT NULL);

CREATE TABLE dbo.Article (id bigint PRIMARY KEY, dernierPA numeric(19,2) NOT NULL DEFAULT 0);
CREATE TABLE dbo.ArticleSpecial (id bigint PRIMARY KEY);
CREATE TABLE dbo.Taille (id integer PRIMARY KEY);
CREATE TABLE dbo.Model (id integer PRIMARY KEY);
CREATE TABLE dbo.FournMag (id integer PRIMARY KEY);
CREATE TABLE dbo.SousCategorie (id integer PRIMARY KEY);
CREATE TABLE dbo.Categorie (id integer PRIMARY KEY);
CREATE TABLE dbo.Mod_Crit (id integer PRIMARY KEY);
CREATE TABLE dbo.Critere (id integer PRIMARY KEY);
CREATE TABLE dbo.couleur (id integer PRIMARY KEY);

CREATE TABLE dbo.StockMag (
    idMag integer NOT NULL,
    idArt bigint NOT NULL REFERENCES dbo.Article,
    quantite numeric(9,2) NOT NULL DEFAULT 0,
    prixAchat numeric(19,2) NOT NULL DEFAULT 0,
    prixVente numeric(19,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (idMag, idArt));

CREATE TABLE dbo.Commande (id integer PRIMARY KEY, idMag integer NOT NULL, idFourn integer NOT NULL);

CREATE TABLE dbo.LigneCom (
    idCom integer NOT NULL REFERENCES dbo.Commande,
    idArt bigint NOT NULL REFERENCES dbo.Article,
    quantite numeric(9,2) NOT NULL DEFAULT 0,
    quantiteLivree numeric(9,2) NOT NULL DEFAULT 0,
    prixAchat numeric(19,2) NOT NULL DEFAULT 0,
    prixVente numeric(19,2) NOT NULL DEFAULT 0,
    prixAchatExpediteur numeric(19,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (idCom, idArt));

-- BL (delivery notes) and their lines.
CREATE TABLE dbo.LivraisonRetour (
    id serial PRIMARY KEY, type smallint NOT NULL, idMag integer NOT NULL, idFourn integer NOT NULL,
    numero varchar(10), dateLivr varchar(10), pointe boolean NOT NULL DEFAULT false, idFact integer,
    idCom integer, totAtypique numeric(19,2), remise numeric(19,2), comRetro numeric(19,2),
    obs varchar(300), tempo boolean NOT NULL DEFAULT false, cloture boolean NOT NULL DEFAULT false);

CREATE TABLE dbo.LigneLivr (
    id bigserial PRIMARY KEY, idLivr integer NOT NULL REFERENCES dbo.LivraisonRetour,
    idArt bigint NOT NULL REFERENCES dbo.Article, quantite numeric(9,2) NOT NULL,
    prixAchat numeric(19,2) NOT NULL DEFAULT 0, prixVente numeric(19,2) NOT NULL DEFAULT 0,
    prixAchatExp numeric(19,2) NOT NULL DEFAULT 0, lot varchar(50), dateLimite char(10));

CREATE TABLE dbo.StatA (
    id bigserial PRIMARY KEY, idBL integer NOT NULL, idMag integer NOT NULL, idArt bigint NOT NULL,
    quantite numeric(9,2) NOT NULL, montant numeric(19,2) NOT NULL);

CREATE TABLE dbo.Operation (
    id bigserial PRIMARY KEY, dateOp timestamp NOT NULL DEFAULT now(), idMag integer, lieu integer,
    operation varchar(256), montant numeric(19,2), qtt numeric(9,2), idInterne integer, typeOp integer,
    nomLieu varchar(50), modifStock boolean, modifStat boolean);

CREATE TABLE dbo.InventLog (id serial PRIMARY KEY, idMag integer NOT NULL, dateOp timestamp NOT NULL, "desc" varchar(50));

CREATE TABLE dbo.InventLigne (
    id bigserial PRIMARY KEY, idLog integer NOT NULL REFERENCES dbo.InventLog, idMag integer NOT NULL,
    idArt bigint NOT NULL, ecart numeric(19,2) NOT NULL);

CREATE TABLE dbo.NumBon (type smallint, idSrc integer, idDest integer, num integer NOT NULL, PRIMARY KEY (type, idSrc, idDest));

CREATE FUNCTION dbo.LogOperation(idMag integer, lieu integer, operation text, montant numeric, qtt numeric,
    idInterne integer, typeOp integer, nomLieu text, modifStock boolean, modifStat boolean) RETURNS integer AS $$
BEGIN
    INSERT INTO dbo.Operation (idMag, lieu, operation, montant, qtt, idInterne, typeOp, nomLieu, modifStock, modifStat)
    VALUES (idMag, lieu, operation::varchar(256), montant, qtt, idInterne, typeOp, nomLieu::varchar(50), modifStock, modifStat);
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.AddBL(type smallint, idMag integer, idFourn integer, numero text, dateLivr text, pointe boolean,
    idFact integer, idCom integer, totAtypique numeric, remise numeric, comRetro numeric, obs text, tempo boolean,
    INOUT id integer) AS $$
#variable_conflict use_variable
BEGIN
    INSERT INTO dbo.LivraisonRetour AS l (type, idMag, idFourn, numero, dateLivr, pointe, idFact, idCom, totAtypique, remise, comRetro, obs, tempo)
    VALUES (type, idMag, idFourn, numero::varchar(10), dateLivr::varchar(10), pointe, idFact, idCom, totAtypique, remise, comRetro, obs::varchar(300), tempo)
    RETURNING l.id INTO id;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.AddLigneLivr(idLivr integer, idArt bigint, qte numeric, PA numeric, PV numeric, PAExp numeric,
    lot text, dateLimite text) RETURNS integer AS $$
BEGIN
    INSERT INTO dbo.LigneLivr (idLivr, idArt, quantite, prixAchat, prixVente, prixAchatExp, lot, dateLimite)
    VALUES (idLivr, idArt, qte, PA, PV, PAExp, lot::varchar(50), dateLimite::char(10));
    RETURN 0;
END $$ LANGUAGE plpgsql;

-- The order lines of the BL's order take the quantities that the BL delivered.
CREATE FUNCTION dbo.UpdateLignesBCFromBL(idBL integer) RETURNS integer AS $$
#variable_conflict use_variable
BEGIN
    UPDATE dbo.LigneCom AS lc SET quantiteLivree = d.qte
    FROM (SELECT l.idCom, ll.idArt, sum(ll.quantite) AS qte FROM dbo.LigneLivr ll
          JOIN dbo.LivraisonRetour l ON l.id = ll.idLivr WHERE l.id = idBL GROUP BY l.idCom, ll.idArt) d
    WHERE lc.idCom = d.idCom AND lc.idArt = d.idArt;
    RETURN 0;
END $$ LANGUAGE plpgsql;

-- The BL's lines go into the stock of its store (out of it when sortieStock); applyMagDest books
-- the other side in the stock of idFourn.
CREATE FUNCTION dbo.AddStockFromBL(idBL integer, sortieStock boolean, applyMagDest boolean, updatePA boolean,
    updateDernierPA boolean) RETURNS integer AS $$
#variable_conflict use_variable
DECLARE
    sens integer := CASE WHEN sortieStock THEN -1 ELSE 1 END;
BEGIN
    INSERT INTO dbo.StockMag AS s (idMag, idArt, quantite, prixAchat, prixVente)
    SELECT m.idMag, ll.idArt, sum(ll.quantite) * m.sens, max(ll.prixAchat), max(ll.prixVente)
    FROM dbo.LigneLivr ll JOIN dbo.LivraisonRetour l ON l.id = ll.idLivr
    CROSS JOIN LATERAL (VALUES (l.idMag, sens), (l.idFourn, -sens)) AS m (idMag, sens)
    WHERE l.id = idBL AND (m.idMag = l.idMag OR applyMagDest)
    GROUP BY m.idMag, ll.idArt, m.sens
    ON CONFLICT (idMag, idArt) DO UPDATE SET quantite = s.quantite + EXCLUDED.quantite,
        prixAchat = CASE WHEN updatePA THEN EXCLUDED.prixAchat ELSE s.prixAchat END;
    IF updateDernierPA THEN
        UPDATE dbo.Article AS a SET dernierPA = ll.prixAchat FROM dbo.LigneLivr ll WHERE ll.idLivr = idBL AND a.id = ll.idArt;
    END IF;
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.AddStatAFromBL(idBL integer, sortieStock boolean, applyMagDest boolean, idBL2 integer) RETURNS integer AS $$
#variable_conflict use_variable
DECLARE
    sens integer := CASE WHEN sortieStock THEN -1 ELSE 1 END;
BEGIN
    INSERT INTO dbo.StatA (idBL, idMag, idArt, quantite, montant)
    SELECT l.id, m.idMag, ll.idArt, ll.quantite * m.sens, ll.quantite * ll.prixAchat * m.sens
    FROM dbo.LigneLivr ll JOIN dbo.LivraisonRetour l ON l.id = ll.idLivr
    CROSS JOIN LATERAL (VALUES (l.idMag, sens), (l.idFourn, -sens)) AS m (idMag, sens)
    WHERE l.id = idBL AND (m.idMag = l.idMag OR applyMagDest);
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.DeleteStatFromBL(idBL integer) RETURNS integer AS $$
#variable_conflict use_variable
BEGIN
    DELETE FROM dbo.StatA AS s WHERE s.idBL = idBL;
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.InventLogCreate(idMag integer, dateOp timestamp, "desc" text, INOUT id integer) AS $$
#variable_conflict use_variable
BEGIN
    INSERT INTO dbo.InventLog AS i (idMag, dateOp, "desc") VALUES (idMag, dateOp, "desc"::varchar(50)) RETURNING i.id INTO id;
END $$ LANGUAGE plpgsql;

-- The stock loses ecart (theoretical - real), and the inventory keeps the line.
CREATE FUNCTION dbo.InventUpdateStock(idMag integer, idArt bigint, ecart numeric, idLog integer) RETURNS integer AS $$
#variable_conflict use_variable
BEGIN
    INSERT INTO dbo.StockMag AS s (idMag, idArt, quantite) VALUES (idMag, idArt, -ecart)
    ON CONFLICT ON CONSTRAINT stockmag_pkey DO UPDATE SET quantite = s.quantite - ecart;
    INSERT INTO dbo.InventLigne (idLog, idMag, idArt, ecart) VALUES (idLog, idMag, idArt, ecart);
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.UpdateLigneBL(id bigint, quantite numeric, prixAchat numeric, prixVente numeric) RETURNS integer AS $$
#variable_conflict use_variable
BEGIN
    UPDATE dbo.LigneLivr AS ll SET quantite = quantite, prixAchat = prixAchat, prixVente = prixVente WHERE ll.id = id;
    RETURN 0;
END $$ LANGUAGE plpgsql;

-- The stock of idMag moves from the line's old quantity to its new one.
CREATE FUNCTION dbo.UpdateStockFromLigneBon(idArt bigint, idMag integer, ancienneQte numeric, ancienPA numeric,
    qte numeric, PA numeric) RETURNS integer AS $$
#variable_conflict use_variable
BEGIN
    UPDATE dbo.StockMag AS s SET quantite = s.quantite - ancienneQte + qte WHERE s.idMag = idMag AND s.idArt = idArt;
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.ValidateRetro(idBL integer) RETURNS integer AS $$
#variable_conflict use_variable
BEGIN
    UPDATE dbo.LivraisonRetour AS l SET pointe = true, cloture = true WHERE l.id = idBL;
    RETURN 0;
END $$ LANGUAGE plpgsql;

CREATE FUNCTION dbo.GetNumBon(type smallint, idSrc integer, idDest integer, INOUT num integer) AS $$
#variable_conflict use_variable
BEGIN
    INSERT INTO dbo.NumBon AS n (type, idSrc, idDest, num) VALUES (type, idSrc, idDest, 1)
    ON CONFLICT ON CONSTRAINT numbon_pkey DO UPDATE SET num = n.num + 1 RETURNING n.num INTO num;
END $$ LANGUAGE plpgsql;
