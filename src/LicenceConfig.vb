''' <summary>
''' Holds fixed licensing settings as compile-time constants: two RSA public keys in the .NET XML
''' key format, the addresses of the licence file, the activation script and the match-file sending
''' script, and a contact email. Because they are Const, their values are substituted into the code
''' that reads them at compile time, so changing one means rebuilding that code.
''' </summary>
Public Module LicenceConfig
    ''' <summary>
    ''' Only Modulus and Exponent are present, with no private parameters, so this key serves
    ''' public-key operations such as signature verification.
    ''' </summary>
    Public Const ClePubliqueXml As String =
  "<RSAKeyValue>" &
  "<Modulus>xUvJ5nRiEr6bJ95WYXeYa4LHKPuIaLeTL/I2HXByBaVtty4n1linfeYJJrTlHNd9BRsg" &
  "4lUZeZ1wgEA+7uupPb+LSK86xRtiJg+qBljSS+TIVKpv6ZMziIoqv+375KC9KlvRKDpQKWeckvYW" &
  "GfkJ6HVQhEYfOFdTHUnpRkAL/xvJ82gxDwZS7e6vO/irYn8/bdbItsiyMCjFb8Z+eCUaO2tt9FBd" &
  "OeDTsaCrDOeXVhpS1yRoqw9rmPmIXq2qGH798+brNjuZkXqac/5aCMoLwaqgVTPziMsWfMhp7CbT" &
  "LFDBQo7TgI19azgXS46UNRqV0DwMds4iwF9p2/s9aqpaR9AuWTGCe/GpZtPiTpID3quvWwMJLoq9" &
  "PqQselXjlho3ajk8NumgUfEOLxBpW6pXKc6uGPzmcS7M19t+/C0S0qe7jCwcXpKAsUw6+bwsQRs8" &
  "2RIeZ7GiPJM3cBU3HQec7QFaiTXhVkenIubpKT64fVykib0GAN0zDB1JlI65uWPp" &
  "</Modulus>" &
  "<Exponent>AQAB</Exponent>" &
  "</RSAKeyValue>"

Public Const AdresseFichier As String =
    "licences.example/femto/licences.dat"

    ''' <summary>
    ''' This is a separate public key from ClePubliqueXml, so anything checked against one will not
    ''' verify against the other.
    ''' </summary>
    Public Const ClePubliqueActivationXml As String =
  "<RSAKeyValue>" &
        "<Modulus>4PL/+5jZPnmYtazmh4hPrh8ctzqluolMRDv9zr2jxdQEjvmWTQhKxITMbTUIPLm0LeeupXgWRFaG" &
        "BxKwXcYq8v2ofJJ4Y6nCe4WSZzAa5i5vKc2wWy0+00lpgy1rv0XwKhQKLgwO1CjYtvkb9MvNrkX2fWJQCZ5eDCNm" &
        "FZ+dS440Tk358YnzYofcaxIt5T+1/8S8Aqv5reuwd9g/xHqciRpDlVziaVVHviC75GcadzNoBRYOqM/pxjISl/GY" &
        "Ckrr64Ecm16LplcMuJWp2s8Y7dMqMgx56HyOruauiQZVS5X1O7r72IsZxNIfP/nmWAzMeLoi8fpBWQ0MlO4NLmz5" &
        "raKqp+eUQ+HJN5tvNOEUmHqbiwsOtTlpqh7PlgmR142qgQrm/Aec1SVsbexuCoPOLkDCXSgsssujO3sUOfAVf6ww" &
        "m8daOH8NVDnqNtHqi+4BoskNX9ICtAHTchVIYqL/l3Z59CPs7SNHWDP/MR6btFBq7grMY5prJgniOaI17ouZ" &
        "</Modulus>" &
  "<Exponent>AQAB</Exponent>" &
  "</RSAKeyValue>"

    ''' <summary>
    ''' Unlike AdresseFichier, this address carries an explicit https scheme.
    ''' </summary>
    Public Const AdresseActivation As String = "https://licences.example/femto/activer.php"
    ''' <summary>Script du site qui envoie le .mat d'un match aux joueurs
    ''' (frmMatch.MatEmailSending.vb). Le profil peut en nommer un autre
    ''' (WarpCalibration.AdresseScriptEnvoiMat).</summary>
    Public Const AdresseEnvoiMat As String = "https://licences.example/femto/envoi_mat.php"
    Public Const AdresseContact As String = "contact@licences.example"
End Module
