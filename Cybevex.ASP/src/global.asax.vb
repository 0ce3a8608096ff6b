' Exposes the current request's profile, typed as DefaultProfile, to this application class.
Imports System.Web.Profile
Namespace ASP
Public Class _global_asax
    Inherits Cybevex.Produce.Global_asax

        Protected ReadOnly Property Profile() As DefaultProfile
            Get
                ' DirectCast throws InvalidCastException when the profile object is not a
                ' DefaultProfile.
                Return DirectCast(Context.Profile, DefaultProfile)
            End Get
        End Property

End Class
End Namespace
