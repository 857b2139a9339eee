/*
 * Declares global usings for the project and an empty static DbInitializer class.
 */
global using System;
global using System.Collections.Generic;
global using System.Data;

namespace WelmeTia.Devices.Data26002700
{
    public static class DbInitializer
    {
    }
}
