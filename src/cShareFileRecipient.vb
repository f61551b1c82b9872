''' <summary>
''' Names a share recipient through a single cShareFileUser held in User.
''' </summary>
Friend Class cShareFileRecipient

    Property User As cShareFileUser

End Class
