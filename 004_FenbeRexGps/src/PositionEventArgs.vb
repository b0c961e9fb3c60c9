Imports System

#Region " Position Event Handler "

Public Delegate Sub PositionEventHandler(ByVal sender As Object, ByVal e As PositionEventArgs)

#Region " Position Event Args "

''' <summary>
''' Represents the position object when passed to position event handler methods.
''' </summary>
''' <remarks></remarks>
Public Class PositionEventArgs : Inherits EventArgs

#Region " Members "

    Private pPosition As Position

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Instantiate a new PositionEventArgs object.
    ''' </summary>
    ''' <param name="value">The position object.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal value As Position)
        ' Stores the reference passed in rather than a copy, so handlers see any later changes
        ' to the same Position.
        Me.Position = value
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the position object.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Position() As Position
        Get
            Return pPosition
        End Get
        Private Set(ByVal value As Position)
            ' The private setter leaves handlers unable to swap the position after
            ' construction.
            pPosition = value

        End Set
    End Property

#End Region

End Class

#End Region

#End Region
