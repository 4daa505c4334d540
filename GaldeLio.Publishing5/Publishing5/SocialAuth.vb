' Empty model type that SocialAuthWindowViewModel wraps as its Model.
Namespace Publishing5
Public Class SocialAuth

End Class
End Namespace
