using System;
using ___zalroto;

// Signs in through LicenseNativeX64.Login with the two strings given on the command line and,
// when a third value is given, that number as its last argument.
uint handle = 0;
int status = LicenseNativeX64.Login(args[0], args[1], null, ref handle, args.Length > 2 ? int.Parse(args[2]) : 0);
if (status != 0)
{
    var error = new LicenseException(status);
    Console.WriteLine($"Login refused: {error.GetType().Name}, status {error.StatusCode}");
    return 1;
}
Console.WriteLine($"Login accepted: handle {handle}");
return 0;
