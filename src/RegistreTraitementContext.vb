Imports System.Data.Entity

''' <summary>
''' Unit of work over the processing register. Each DbSet below maps one table, and the base class
''' assigns these properties when the context is built.
''' </summary>
Public Class RegistreTraitementContext
    Inherits DbContext

    ' Vous pouvez ajouter du code personnalisé à ce fichier. Les modifications apportées à ce fichier seront conservées, même si le modèle est actualisé.
    '
    ' Si vous souhaitez que Entity Framework supprime et recrée automatiquement votre base de données chaque fois que vous modifiez le modèle avec des propriétés ajoutées, supprimées ou renommées, ou des classes ajoutées ou supprimées, ajoutez une ligne de code dans la routine Application_Start des fichiers Global.asax.vb pour appeler Database.SetInitializer(New DropCreateDatabaseIfModelChanges(Of RegistreTraitementContext)())
    '
    ' Si vous souhaitez que Entity Framework supprime, recréer, puis réinitialiser la base de données avec des données de test chaque fois que vous modifiez le modèle, puis ajouter une sous-classe dans Database.SetInitializer avec une méthode Seed qui donne au système de base de données les données de test à créer 
    '  ou ajoutez un appel à Database.SetInitializer mais avec la version DropCreateDatabaseAlways de la Database.SetInitializer.

    Public Sub New()
        ' The "name=" form makes Entity Framework read this connection string from the config
        ' file. If the entry is missing, using the context throws instead of creating a database
        ' named by convention.
        MyBase.New("name=RegistreTraitementContext")
    End Sub

    ''' <summary>
    ''' Overridable lets a subclass or test double replace these sets. Property names are singular
    ''' and match the entity types they hold.
    ''' </summary>
    Public Overridable Property AccesIllegitime As DbSet(Of AccesIllegitime)
    Public Overridable Property DisparitionDonnee As DbSet(Of DisparitionDonnee)
    Public Overridable Property DonneeCaracterePersonnel As DbSet(Of DonneeCaracterePersonnel)
    Public Overridable Property DonneeCaractereSensible As DbSet(Of DonneeCaractereSensible)
    Public Overridable Property DureeConservationDonnee As DbSet(Of DureeConservationDonnee)
    Public Overridable Property Fichier As DbSet(Of Fichier)
    Public Overridable Property FinaliteDonnee As DbSet(Of FinaliteDonnee)
    Public Overridable Property Gravite As DbSet(Of Gravite)
    Public Overridable Property LegitimationCaracterePersonnel As DbSet(Of LegitimationCaracterePersonnel)
    Public Overridable Property LegitimationCaractereSensible As DbSet(Of LegitimationCaractereSensible)
    Public Overridable Property Mesure As DbSet(Of Mesure)
    Public Overridable Property MesureTraitement As DbSet(Of MesureTraitement)
    Public Overridable Property ModificationNonDesiree As DbSet(Of ModificationNonDesiree)
    Public Overridable Property PersonneConcernee As DbSet(Of PersonneConcernee)
    Public Overridable Property Role As DbSet(Of Role)
    Public Overridable Property [Service] As DbSet(Of [Service])
    Public Overridable Property SourceMenace As DbSet(Of SourceMenace)
    Public Overridable Property SourceRisque As DbSet(Of SourceRisque)
    Public Overridable Property SupportDonnee As DbSet(Of SupportDonnee)
    Public Overridable Property Traitement As DbSet(Of Traitement)
    Public Overridable Property Utilisateur As DbSet(Of Utilisateur)
    Public Overridable Property Vraisemblance As DbSet(Of Vraisemblance)

    ''' <summary>
    ''' Each IdX property is the foreign key of its navigation, so setting one fills the other.
    ''' Cascade is off: a lookup entry still in use cannot be deleted with the rows that use it.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(ByVal modelBuilder As DbModelBuilder)
        MyBase.OnModelCreating(modelBuilder)
        modelBuilder.Entity(Of Role).HasMany(Function(e) e.Utilisateur).WithRequired(Function(e) e.Role).HasForeignKey(Function(e) e.IdRole).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of [Service]).HasMany(Function(e) e.Utilisateur).WithRequired(Function(e) e.Service).HasForeignKey(Function(e) e.IdService).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of [Service]).HasMany(Function(e) e.Traitement).WithRequired(Function(e) e.Service).HasForeignKey(Function(e) e.IdService).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of PersonneConcernee).HasMany(Function(e) e.Traitement).WithRequired(Function(e) e.PersonneConcernee).HasForeignKey(Function(e) e.IdPersonneConcerne).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of DureeConservationDonnee).HasMany(Function(e) e.Traitement).WithRequired(Function(e) e.DureeConservationDonnee).HasForeignKey(Function(e) e.IdDureeConservationDonnee).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of LegitimationCaracterePersonnel).HasMany(Function(e) e.Traitement).WithRequired(Function(e) e.LegitimationCaracterePersonnel).HasForeignKey(Function(e) e.IdLegitimationPersonnel).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of LegitimationCaractereSensible).HasMany(Function(e) e.Traitement).WithRequired(Function(e) e.LegitimationCaractereSensible).HasForeignKey(Function(e) e.IdLegitimationSensible).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of FinaliteDonnee).HasMany(Function(e) e.Traitement).WithRequired(Function(e) e.FinaliteDonnee).HasForeignKey(Function(e) e.IdFinaliteDonnee).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of AccesIllegitime).HasMany(Function(e) e.Traitement).WithOptional(Function(e) e.AccesIllegitime).HasForeignKey(Function(e) e.IdAccesIll)
        modelBuilder.Entity(Of DisparitionDonnee).HasMany(Function(e) e.Traitement).WithOptional(Function(e) e.DisparitionDonnee).HasForeignKey(Function(e) e.IdDispDonnee)
        modelBuilder.Entity(Of ModificationNonDesiree).HasMany(Function(e) e.Traitement).WithOptional(Function(e) e.ModificationNonDesiree).HasForeignKey(Function(e) e.IdModNonDesiree)
        modelBuilder.Entity(Of Traitement).HasMany(Function(e) e.Fichier).WithRequired(Function(e) e.Traitement).HasForeignKey(Function(e) e.IdTraitement).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Traitement).HasMany(Function(e) e.MesureTraitement).WithRequired(Function(e) e.Traitement).HasForeignKey(Function(e) e.IdTraitement).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Gravite).HasMany(Function(e) e.AccesIllegitime).WithRequired(Function(e) e.Gravite).HasForeignKey(Function(e) e.IdGravite).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Gravite).HasMany(Function(e) e.DisparitionDonnee).WithRequired(Function(e) e.Gravite).HasForeignKey(Function(e) e.IdGravite).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Gravite).HasMany(Function(e) e.ModificationNonDesiree).WithRequired(Function(e) e.Gravite).HasForeignKey(Function(e) e.IdGravite).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Vraisemblance).HasMany(Function(e) e.AccesIllegitime).WithRequired(Function(e) e.Vraisemblance).HasForeignKey(Function(e) e.IdVraisemblance).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Vraisemblance).HasMany(Function(e) e.DisparitionDonnee).WithRequired(Function(e) e.Vraisemblance).HasForeignKey(Function(e) e.IdVraisemblance).WillCascadeOnDelete(False)
        modelBuilder.Entity(Of Vraisemblance).HasMany(Function(e) e.ModificationNonDesiree).WithRequired(Function(e) e.Vraisemblance).HasForeignKey(Function(e) e.IdVraisemblance).WillCascadeOnDelete(False)
    End Sub

End Class
