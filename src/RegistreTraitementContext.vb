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

End Class
