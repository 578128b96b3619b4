Imports System.Threading
Imports System.Threading.Tasks

Namespace Boekhouding

    Public Interface IExactTokenOpslag

        ''' <summary>
        ''' Hold the lock from SlotAsync across reading, refreshing and saving, so two callers never
        ''' rotate the same refresh token at once.
        ''' </summary>
        Function LeesAsync(annuleer As CancellationToken) As Task(Of ExactTokens)

        Function BewaarAsync(t As ExactTokens, annuleer As CancellationToken) As Task

        ''' <summary>
        ''' Neemt een exclusieve lock af op de opslag. Ander roulerend gebruik van
        ''' hetzelfde refresh-token wordt hierdoor geserialiseerd gehouden, zodat
        ''' Exact er niet (onterecht) de grendel op legt.
        ''' </summary>
        Function SlotAsync(annuleer As CancellationToken) As Task(Of IDisposable)

    End Interface

End Namespace
