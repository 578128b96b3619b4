Imports Microsoft.Data.SqlClient

Namespace Global.PrivoNix.Data

    ''' <summary>
    ''' Eén verbinding met de database van deze instellingen, voor een kort stuk werk (een test);
    ''' Dispose sluit ze.
    ''' </summary>
    Public Class TaltenixDbContext
        Implements IDisposable

        ''' <summary>The connection; Dapper opens it when it is still closed.</summary>
        Public ReadOnly Property Sql As SqlConnection

        Public Sub New(instellingen As Global.PrivoNix.App.Instellingen)
            _Sql = New SqlConnection(instellingen.ConnectionString())
        End Sub

        ''' <summary>Opent de verbinding; een server, database of aanmelding die niet lukt, geeft een uitzondering.</summary>
        Public Async Function KanVerbindenAsync() As Task
            If Sql.State <> ConnectionState.Open Then Await Sql.OpenAsync()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Sql.Dispose()
        End Sub

    End Class

    Public NotInheritable Class Bewaren

        Private Sub New()
        End Sub

        ''' <summary>Meldt zich aan bij de server met de aanmelding van de context: een geweigerde aanmelding geeft een uitzondering.</summary>
        Public Shared Sub ControleerIdentificatie(db As TaltenixDbContext)
            If db.Sql.State <> ConnectionState.Open Then db.Sql.Open()
        End Sub

    End Class

End Namespace
