' Entity Framework 6 context for incident records: it exposes one set per table, and
' OnModelCreating sets the column encoding and the foreign keys. Incident hangs off three required
' links (cause, place, and type via TypeIncident_Incident) and one optional file. Each required
' link has cascade delete turned off. So a cause, place, type or incident row that is still
' referenced can't be deleted until the rows that use it are reassigned or removed.
Imports System.Data.Entity

Public Class IncidentContext
    Inherits DbContext

    Public Sub New()
        ' The "name=" form makes Entity Framework read the connection string stored under this key
        ' in the application configuration. If that entry is missing, the context throws rather
        ' than creating a database by convention.
        MyBase.New("name=IncidentContext")
    End Sub   
    Public Overloads Overridable Property CauseIncident() As DbSet(Of CauseIncident)
    Public Overloads Overridable Property FichierIncident() As DbSet(Of FichierIncident)
    Public Overloads Overridable Property Incident() As DbSet(Of Incident)
    Public Overloads Overridable Property LieuIncident() As DbSet(Of LieuIncident)
    Public Overloads Overridable Property TypeIncident() As DbSet(Of TypeIncident)
    Public Overloads Overridable Property TypeIncident_Incident() As DbSet(Of TypeIncident_Incident)
    ''' <summary>
    ''' Each IsUnicode(false) call maps that text property to a non-Unicode (varchar) column instead
    ''' of nvarchar.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(ByVal modelBuilder As DbModelBuilder)
        MyBase.OnModelCreating(modelBuilder)
        modelBuilder.Entity(Of CauseIncident).Property(Function(e) e.Libelle).IsUnicode(false)
        modelBuilder.Entity(Of CauseIncident).HasMany(Function(e) e.Incident).WithRequired(Function(e) e.CauseIncident).HasForeignKey(Function(e) e.IdCauseIncident).WillCascadeOnDelete(false)
        modelBuilder.Entity(Of FichierIncident).Property(Function(e) e.Path).IsUnicode(false)
        modelBuilder.Entity(Of FichierIncident).Property(Function(e) e.Nom).IsUnicode(false)
        ' This link is optional: IdFichierIncident may be null, so an incident can exist without
        ' an attached file.
        modelBuilder.Entity(Of FichierIncident).HasMany(Function(e) e.Incident).WithOptional(Function(e) e.FichierIncident).HasForeignKey(Function(e) e.IdFichierIncident)
        modelBuilder.Entity(Of Incident).Property(Function(e) e.Nom).IsUnicode(false)
        modelBuilder.Entity(Of Incident).Property(Function(e) e.Description).IsUnicode(false)
        modelBuilder.Entity(Of Incident).Property(Function(e) e.TxtInfoPersConcerne).IsUnicode(false)
        modelBuilder.Entity(Of Incident).Property(Function(e) e.CommentaireDPO).IsUnicode(false)
        modelBuilder.Entity(Of Incident).Property(Function(e) e.TxtDescrLieuIncident).IsUnicode(false)
        ' TypeIncident_Incident serves as a join table, so one incident can carry several types,
        ' each with its own TxtAutre text.
        modelBuilder.Entity(Of Incident).HasMany(Function(e) e.TypeIncident_Incident).WithRequired(Function(e) e.Incident).HasForeignKey(Function(e) e.IdIncident).WillCascadeOnDelete(false)
        modelBuilder.Entity(Of LieuIncident).Property(Function(e) e.Libelle).IsUnicode(false)
        modelBuilder.Entity(Of LieuIncident).HasMany(Function(e) e.Incident).WithRequired(Function(e) e.LieuIncident).HasForeignKey(Function(e) e.IdLieuIncident).WillCascadeOnDelete(false)
        modelBuilder.Entity(Of TypeIncident).Property(Function(e) e.Libelle).IsUnicode(false)
        modelBuilder.Entity(Of TypeIncident).HasMany(Function(e) e.TypeIncident_Incident).WithRequired(Function(e) e.TypeIncident).HasForeignKey(Function(e) e.IdTypeIncident).WillCascadeOnDelete(false)
        modelBuilder.Entity(Of TypeIncident_Incident).Property(Function(e) e.TxtAutre).IsUnicode(false)
    End Sub
End Class
