-- Schema of the two Entity Framework contexts, as EF 6 creates it on MariaDB (loaded once when the database is new).
SET FOREIGN_KEY_CHECKS=0;
USE rgpd_registre;
CREATE TABLE `accesillegitime` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `IdGravite` bigint(20) NOT NULL,
  `IdVraisemblance` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdGravite` (`IdGravite`),
  KEY `IdVraisemblance` (`IdVraisemblance`),
  CONSTRAINT `Gravite_AccesIllegitime` FOREIGN KEY (`IdGravite`) REFERENCES `gravite` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `Vraisemblance_AccesIllegitime` FOREIGN KEY (`IdVraisemblance`) REFERENCES `vraisemblance` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `disparitiondonnee` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `IdGravite` bigint(20) NOT NULL,
  `IdVraisemblance` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdVraisemblance` (`IdVraisemblance`),
  KEY `IdGravite` (`IdGravite`),
  CONSTRAINT `Gravite_DisparitionDonnee` FOREIGN KEY (`IdGravite`) REFERENCES `gravite` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `Vraisemblance_DisparitionDonnee` FOREIGN KEY (`IdVraisemblance`) REFERENCES `vraisemblance` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `donneecaracterepersonnel` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `donneecaracterepersonneltraitements` (
  `DonneeCaracterePersonnel_Id` bigint(20) NOT NULL,
  `Traitement_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`DonneeCaracterePersonnel_Id`,`Traitement_Id`),
  KEY `DonneeCaracterePersonnel_Traitement_Target` (`Traitement_Id`),
  CONSTRAINT `DonneeCaracterePersonnel_Traitement_Source` FOREIGN KEY (`DonneeCaracterePersonnel_Id`) REFERENCES `donneecaracterepersonnel` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `DonneeCaracterePersonnel_Traitement_Target` FOREIGN KEY (`Traitement_Id`) REFERENCES `traitement` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `donneecaracteresensible` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `donneecaracteresensibletraitements` (
  `DonneeCaractereSensible_Id` bigint(20) NOT NULL,
  `Traitement_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`DonneeCaractereSensible_Id`,`Traitement_Id`),
  KEY `DonneeCaractereSensible_Traitement_Target` (`Traitement_Id`),
  CONSTRAINT `DonneeCaractereSensible_Traitement_Source` FOREIGN KEY (`DonneeCaractereSensible_Id`) REFERENCES `donneecaracteresensible` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `DonneeCaractereSensible_Traitement_Target` FOREIGN KEY (`Traitement_Id`) REFERENCES `traitement` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `dureeconservationdonnee` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `fichier` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Path` longtext NOT NULL,
  `Nom` longtext NOT NULL,
  `IdTraitement` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdTraitement` (`IdTraitement`),
  CONSTRAINT `Traitement_Fichier` FOREIGN KEY (`IdTraitement`) REFERENCES `traitement` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `finalitedonnee` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `gravite` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci DEFAULT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `legitimationcaracterepersonnel` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `legitimationcaracteresensible` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `mesure` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Type` varchar(40) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci DEFAULT NULL,
  `Titre` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Description` longtext DEFAULT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `mesuretraitement` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Titre` longtext DEFAULT NULL,
  `Explication` longtext DEFAULT NULL,
  `Commentaire` longtext DEFAULT NULL,
  `IdTraitement` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdTraitement` (`IdTraitement`),
  CONSTRAINT `Traitement_MesureTraitement` FOREIGN KEY (`IdTraitement`) REFERENCES `traitement` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `mesuretraitementaccesillegitimes` (
  `MesureTraitement_Id` bigint(20) NOT NULL,
  `AccesIllegitime_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`MesureTraitement_Id`,`AccesIllegitime_Id`),
  KEY `MesureTraitement_AccesIllegitime_Target` (`AccesIllegitime_Id`),
  CONSTRAINT `MesureTraitement_AccesIllegitime_Source` FOREIGN KEY (`MesureTraitement_Id`) REFERENCES `mesuretraitement` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `MesureTraitement_AccesIllegitime_Target` FOREIGN KEY (`AccesIllegitime_Id`) REFERENCES `accesillegitime` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `mesuretraitementdisparitiondonnees` (
  `MesureTraitement_Id` bigint(20) NOT NULL,
  `DisparitionDonnee_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`MesureTraitement_Id`,`DisparitionDonnee_Id`),
  KEY `MesureTraitement_DisparitionDonnee_Target` (`DisparitionDonnee_Id`),
  CONSTRAINT `MesureTraitement_DisparitionDonnee_Source` FOREIGN KEY (`MesureTraitement_Id`) REFERENCES `mesuretraitement` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `MesureTraitement_DisparitionDonnee_Target` FOREIGN KEY (`DisparitionDonnee_Id`) REFERENCES `disparitiondonnee` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `modificationnondesiree` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `IdGravite` bigint(20) NOT NULL,
  `IdVraisemblance` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdVraisemblance` (`IdVraisemblance`),
  KEY `IdGravite` (`IdGravite`),
  CONSTRAINT `Gravite_ModificationNonDesiree` FOREIGN KEY (`IdGravite`) REFERENCES `gravite` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `Vraisemblance_ModificationNonDesiree` FOREIGN KEY (`IdVraisemblance`) REFERENCES `vraisemblance` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `modificationnondesireemesuretraitements` (
  `ModificationNonDesiree_Id` bigint(20) NOT NULL,
  `MesureTraitement_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`ModificationNonDesiree_Id`,`MesureTraitement_Id`),
  KEY `ModificationNonDesiree_MesureTraitement_Target` (`MesureTraitement_Id`),
  CONSTRAINT `ModificationNonDesiree_MesureTraitement_Source` FOREIGN KEY (`ModificationNonDesiree_Id`) REFERENCES `modificationnondesiree` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `ModificationNonDesiree_MesureTraitement_Target` FOREIGN KEY (`MesureTraitement_Id`) REFERENCES `mesuretraitement` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `personneconcernee` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `role` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(10) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `service` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcemenace` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcemenaceaccesillegitimes` (
  `SourceMenace_Id` bigint(20) NOT NULL,
  `AccesIllegitime_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SourceMenace_Id`,`AccesIllegitime_Id`),
  KEY `SourceMenace_AccesIllegitime_Target` (`AccesIllegitime_Id`),
  CONSTRAINT `SourceMenace_AccesIllegitime_Source` FOREIGN KEY (`SourceMenace_Id`) REFERENCES `sourcemenace` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SourceMenace_AccesIllegitime_Target` FOREIGN KEY (`AccesIllegitime_Id`) REFERENCES `accesillegitime` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcemenacedisparitiondonnees` (
  `SourceMenace_Id` bigint(20) NOT NULL,
  `DisparitionDonnee_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SourceMenace_Id`,`DisparitionDonnee_Id`),
  KEY `SourceMenace_DisparitionDonnee_Target` (`DisparitionDonnee_Id`),
  CONSTRAINT `SourceMenace_DisparitionDonnee_Source` FOREIGN KEY (`SourceMenace_Id`) REFERENCES `sourcemenace` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SourceMenace_DisparitionDonnee_Target` FOREIGN KEY (`DisparitionDonnee_Id`) REFERENCES `disparitiondonnee` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcemenacemodificationnondesirees` (
  `SourceMenace_Id` bigint(20) NOT NULL,
  `ModificationNonDesiree_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SourceMenace_Id`,`ModificationNonDesiree_Id`),
  KEY `SourceMenace_ModificationNonDesiree_Target` (`ModificationNonDesiree_Id`),
  CONSTRAINT `SourceMenace_ModificationNonDesiree_Source` FOREIGN KEY (`SourceMenace_Id`) REFERENCES `sourcemenace` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SourceMenace_ModificationNonDesiree_Target` FOREIGN KEY (`ModificationNonDesiree_Id`) REFERENCES `modificationnondesiree` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcerisque` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcerisqueaccesillegitimes` (
  `SourceRisque_Id` bigint(20) NOT NULL,
  `AccesIllegitime_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SourceRisque_Id`,`AccesIllegitime_Id`),
  KEY `SourceRisque_AccesIllegitime_Target` (`AccesIllegitime_Id`),
  CONSTRAINT `SourceRisque_AccesIllegitime_Source` FOREIGN KEY (`SourceRisque_Id`) REFERENCES `sourcerisque` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SourceRisque_AccesIllegitime_Target` FOREIGN KEY (`AccesIllegitime_Id`) REFERENCES `accesillegitime` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcerisquedisparitiondonnees` (
  `SourceRisque_Id` bigint(20) NOT NULL,
  `DisparitionDonnee_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SourceRisque_Id`,`DisparitionDonnee_Id`),
  KEY `SourceRisque_DisparitionDonnee_Target` (`DisparitionDonnee_Id`),
  CONSTRAINT `SourceRisque_DisparitionDonnee_Source` FOREIGN KEY (`SourceRisque_Id`) REFERENCES `sourcerisque` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SourceRisque_DisparitionDonnee_Target` FOREIGN KEY (`DisparitionDonnee_Id`) REFERENCES `disparitiondonnee` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `sourcerisquemodificationnondesirees` (
  `SourceRisque_Id` bigint(20) NOT NULL,
  `ModificationNonDesiree_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SourceRisque_Id`,`ModificationNonDesiree_Id`),
  KEY `SourceRisque_ModificationNonDesiree_Target` (`ModificationNonDesiree_Id`),
  CONSTRAINT `SourceRisque_ModificationNonDesiree_Source` FOREIGN KEY (`SourceRisque_Id`) REFERENCES `sourcerisque` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SourceRisque_ModificationNonDesiree_Target` FOREIGN KEY (`ModificationNonDesiree_Id`) REFERENCES `modificationnondesiree` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `supportdonnee` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `supportdonneetraitements` (
  `SupportDonnee_Id` bigint(20) NOT NULL,
  `Traitement_Id` bigint(20) NOT NULL,
  PRIMARY KEY (`SupportDonnee_Id`,`Traitement_Id`),
  KEY `SupportDonnee_Traitement_Target` (`Traitement_Id`),
  CONSTRAINT `SupportDonnee_Traitement_Source` FOREIGN KEY (`SupportDonnee_Id`) REFERENCES `supportdonnee` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION,
  CONSTRAINT `SupportDonnee_Traitement_Target` FOREIGN KEY (`Traitement_Id`) REFERENCES `traitement` (`Id`) ON DELETE CASCADE ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `traitement` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nom` varchar(150) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `AgentEncodeur` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `AgentContact` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `PrincipeProportionnalite` longtext DEFAULT NULL,
  `GestionSousTraitance` longtext DEFAULT NULL,
  `RemContact` longtext DEFAULT NULL,
  `RemDPD` longtext DEFAULT NULL,
  `DateCrea` datetime NOT NULL,
  `DateModif` datetime NOT NULL,
  `DonneeAJour` tinyint(1) NOT NULL,
  `ToModify` tinyint(1) NOT NULL,
  `ToControlContact` tinyint(1) NOT NULL,
  `ToControlDPD` tinyint(1) NOT NULL,
  `IsValid` tinyint(1) NOT NULL,
  `IsActif` tinyint(1) NOT NULL,
  `IsOpen` tinyint(1) NOT NULL,
  `IdService` bigint(20) NOT NULL,
  `IdPersonneConcerne` bigint(20) NOT NULL,
  `IdDureeConservationDonnee` bigint(20) NOT NULL,
  `IdLegitimationPersonnel` bigint(20) NOT NULL,
  `IdLegitimationSensible` bigint(20) NOT NULL,
  `IdFinaliteDonnee` bigint(20) NOT NULL,
  `IdAccesIll` bigint(20) DEFAULT NULL,
  `IdDispDonnee` bigint(20) DEFAULT NULL,
  `IdModNonDesiree` bigint(20) DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdDureeConservationDonnee` (`IdDureeConservationDonnee`),
  KEY `IdFinaliteDonnee` (`IdFinaliteDonnee`),
  KEY `IdLegitimationPersonnel` (`IdLegitimationPersonnel`),
  KEY `IdLegitimationSensible` (`IdLegitimationSensible`),
  KEY `IdPersonneConcerne` (`IdPersonneConcerne`),
  KEY `IdService` (`IdService`),
  KEY `IdModNonDesiree` (`IdModNonDesiree`),
  KEY `IdDispDonnee` (`IdDispDonnee`),
  KEY `IdAccesIll` (`IdAccesIll`),
  CONSTRAINT `AccesIllegitime_Traitement` FOREIGN KEY (`IdAccesIll`) REFERENCES `accesillegitime` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `DisparitionDonnee_Traitement` FOREIGN KEY (`IdDispDonnee`) REFERENCES `disparitiondonnee` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `DureeConservationDonnee_Traitement` FOREIGN KEY (`IdDureeConservationDonnee`) REFERENCES `dureeconservationdonnee` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `FinaliteDonnee_Traitement` FOREIGN KEY (`IdFinaliteDonnee`) REFERENCES `finalitedonnee` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `LegitimationCaracterePersonnel_Traitement` FOREIGN KEY (`IdLegitimationPersonnel`) REFERENCES `legitimationcaracterepersonnel` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `LegitimationCaractereSensible_Traitement` FOREIGN KEY (`IdLegitimationSensible`) REFERENCES `legitimationcaracteresensible` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `ModificationNonDesiree_Traitement` FOREIGN KEY (`IdModNonDesiree`) REFERENCES `modificationnondesiree` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `PersonneConcernee_Traitement` FOREIGN KEY (`IdPersonneConcerne`) REFERENCES `personneconcernee` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `Service_Traitement` FOREIGN KEY (`IdService`) REFERENCES `service` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `utilisateur` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `DisplayName` varchar(50) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `LogonName` varchar(25) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci NOT NULL,
  `LocalPwd` varchar(250) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci DEFAULT NULL,
  `IdService` bigint(20) NOT NULL,
  `IdRole` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdRole` (`IdRole`),
  KEY `IdService` (`IdService`),
  CONSTRAINT `Role_Utilisateur` FOREIGN KEY (`IdRole`) REFERENCES `role` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `Service_Utilisateur` FOREIGN KEY (`IdService`) REFERENCES `service` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `vraisemblance` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(75) CHARACTER SET utf8mb3 COLLATE utf8mb3_general_ci DEFAULT NULL,
  `Tooltip` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

USE rgpd_incident;
CREATE TABLE `causeincident` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(150) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `fichierincident` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Path` longtext NOT NULL,
  `Nom` longtext NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `incident` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nom` varchar(250) NOT NULL,
  `DateCreation` date NOT NULL,
  `DateConstat` date NOT NULL,
  `DateIncident` date DEFAULT NULL,
  `Description` longtext DEFAULT NULL,
  `IsInfoPersConcerne` tinyint(1) NOT NULL,
  `DateInfoPersConcerne` date DEFAULT NULL,
  `TxtInfoPersConcerne` longtext DEFAULT NULL,
  `IsInfoAutorite` tinyint(1) NOT NULL,
  `DateInfoAutorite` date DEFAULT NULL,
  `IdFichierIncident` bigint(20) DEFAULT NULL,
  `CommentaireDPO` longtext DEFAULT NULL,
  `IdLieuIncident` bigint(20) NOT NULL,
  `TxtDescrLieuIncident` longtext DEFAULT NULL,
  `IdCauseIncident` bigint(20) NOT NULL,
  `IdAgent` bigint(20) NOT NULL,
  `IdService` bigint(20) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdFichierIncident` (`IdFichierIncident`),
  KEY `IdLieuIncident` (`IdLieuIncident`),
  KEY `IdCauseIncident` (`IdCauseIncident`),
  CONSTRAINT `CauseIncident_Incident` FOREIGN KEY (`IdCauseIncident`) REFERENCES `causeincident` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `FichierIncident_Incident` FOREIGN KEY (`IdFichierIncident`) REFERENCES `fichierincident` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `LieuIncident_Incident` FOREIGN KEY (`IdLieuIncident`) REFERENCES `lieuincident` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `lieuincident` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(150) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `typeincident` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `Libelle` varchar(150) NOT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
CREATE TABLE `typeincident_incident` (
  `Id` bigint(20) NOT NULL AUTO_INCREMENT,
  `IdIncident` bigint(20) NOT NULL,
  `IdTypeIncident` bigint(20) NOT NULL,
  `TxtAutre` longtext DEFAULT NULL,
  PRIMARY KEY (`Id`),
  UNIQUE KEY `Id` (`Id`),
  KEY `IdTypeIncident` (`IdTypeIncident`),
  KEY `IdIncident` (`IdIncident`),
  CONSTRAINT `Incident_TypeIncident_Incident` FOREIGN KEY (`IdIncident`) REFERENCES `incident` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION,
  CONSTRAINT `TypeIncident_TypeIncident_Incident` FOREIGN KEY (`IdTypeIncident`) REFERENCES `typeincident` (`Id`) ON DELETE NO ACTION ON UPDATE NO ACTION
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;
