-- Seed data of the register, loaded once after db/schema.sql when the database is new.
USE rgpd_registre;

INSERT INTO Role (Id, Libelle) VALUES (1, 'agent'), (2, 'contact'), (3, 'dpd');

INSERT INTO Service (Id, Libelle) VALUES (1, 'Informatique'), (2, 'Ressources humaines'), (3, 'Direction');

INSERT INTO Utilisateur (Id, DisplayName, LogonName, LocalPwd, IdService, IdRole) VALUES
 (1, 'Jean Dupont', 'jean.dupont', 'agent1', 1, 1),
 (2, 'Marie Martin', 'marie.martin', 'contact1', 1, 2),
 (3, 'Paul Durand', 'paul.durand', 'agent2', 2, 1),
 (4, 'Sophie Bernard', 'sophie.bernard', 'contact2', 2, 2),
 (5, 'Claire Petit', 'claire.petit', 'dpo', 3, 3),
 (6, 'Luc Moreau', 'luc.moreau', 'contact3', 3, 2);

INSERT INTO DonneeCaracterePersonnel (Libelle, Tooltip) VALUES
 ('Nom et prénom', 'Identité de la personne'), ('Adresse postale', NULL), ('Adresse e-mail', NULL), ('Numéro de téléphone', NULL);
INSERT INTO DonneeCaractereSensible (Libelle, Tooltip) VALUES
 ('Données de santé', NULL), ('Opinions politiques', NULL), ('Origine ethnique', NULL);
INSERT INTO SupportDonnee (Libelle, Tooltip) VALUES
 ('Papier', 'Dossiers papier'), ('Base de données', NULL), ('Tableur', NULL);
INSERT INTO PersonneConcernee (Libelle, Tooltip) VALUES
 ('Citoyens', NULL), ('Membres du personnel', NULL), ('Fournisseurs', NULL);
INSERT INTO DureeConservationDonnee (Libelle, Tooltip) VALUES
 ('1 an', NULL), ('5 ans', NULL), ('10 ans', NULL);
INSERT INTO LegitimationCaracterePersonnel (Libelle, Tooltip) VALUES
 ('Consentement', NULL), ('Obligation légale', NULL), ('Mission d''intérêt public', NULL);
INSERT INTO LegitimationCaractereSensible (Libelle, Tooltip) VALUES
 ('Consentement explicite', NULL), ('Médecine du travail', NULL), ('Aucune donnée sensible', NULL);
INSERT INTO FinaliteDonnee (Libelle, Tooltip) VALUES
 ('Gestion du personnel', NULL), ('Aide sociale', NULL), ('Communication', NULL);
INSERT INTO Mesure (Type, Titre, Description, Tooltip) VALUES
 ('Technique', 'Chiffrement', 'Chiffrement des données stockées', NULL),
 ('Technique', 'Sauvegarde', 'Sauvegarde quotidienne', NULL),
 ('Organisationnelle', 'Contrôle d''accès', 'Accès limité aux agents habilités', NULL);
INSERT INTO SourceMenace (Libelle, Tooltip) VALUES
 ('Pirate informatique', NULL), ('Agent interne', NULL), ('Catastrophe naturelle', NULL);
INSERT INTO SourceRisque (Libelle, Tooltip) VALUES
 ('Vol de matériel', NULL), ('Logiciel malveillant', NULL), ('Erreur humaine', NULL);
INSERT INTO Gravite (Libelle, Tooltip) VALUES
 ('Négligeable', NULL), ('Limitée', NULL), ('Importante', NULL), ('Maximale', NULL);
INSERT INTO Vraisemblance (Libelle, Tooltip) VALUES
 ('Négligeable', NULL), ('Limitée', NULL), ('Importante', NULL), ('Maximale', NULL);

USE rgpd_incident;

INSERT INTO TypeIncident (Libelle) VALUES ('Perte de données'), ('Vol de matériel'), ('Accès non autorisé'), ('Autre');
INSERT INTO LieuIncident (Libelle) VALUES ('Bureau'), ('Salle des serveurs'), ('Télétravail');
INSERT INTO CauseIncident (Libelle) VALUES ('Erreur humaine'), ('Acte malveillant'), ('Panne technique');
