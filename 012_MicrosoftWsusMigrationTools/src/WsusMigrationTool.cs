/*===================================================================================*\
* 
* File:          WsusMigrationExport.cs
* Description:   Entry point for application, processes command line arguments
\*===================================================================================*/

using System;
using System.Reflection;
using System.IO;
using System.Xml;
using System.Text;


namespace Microsoft.WsusMigrationTools
{
    /// <summary>
    /// Summary description for WSUSMigrationTool
    /// </summary>
    public class WsusMigrationTool
    {     
        /// <summary>
        /// Help
        /// </summary>
        public static void Usage()
        {
            // Takes the file name of the running module, so the usage line shows the executable's
            // actual name.
            string filename = Path.GetFileName(Assembly.GetExecutingAssembly().GetModules()[0].FullyQualifiedName);
            string usage = "Usage: {0} <filepath>";
            Console.WriteLine( usage, filename );
            Console.WriteLine( "The tool exports target-groups and approvals" );
        }

        /// <summary>
        /// Entry Point
        /// </summary>
        /// <param name="args">
        ///  1. Outputfile
        /// </param>
        [STAThread]
        public static void Main( string[] args )
        {                        
            XmlTextWriter dataWriter = null;
            XmlTextReader tempReader = null;

            try
            {
                // With no arguments, the tool prints usage and exits with code 0, before any file
                // is created.
                if( args.Length < 1 )
                {
                    Usage();
                    Environment.Exit( 0 );
                }
                // A "/?" anywhere inside any argument shows help instead of exporting, even after
                // a valid path, as in "out.xml /?".
                foreach( string arg in args )
                {
                    if( arg.IndexOf( "/?" ) != -1 )
                    {
                        Usage();
                        Environment.Exit( 0 );
                    }
                }

                // Only the first argument is used as the output path; any further arguments are
                // ignored.
                string path = args[0];
                // The file at path is created or overwritten and written as UTF-16. The default
                // formatting puts no indentation or line breaks between elements.
                dataWriter = new XmlTextWriter( path, Encoding.Unicode );
                    
                ExportServerStatus exportStatus = new ExportServerStatus();
                exportStatus.DumpData( dataWriter );      
            }
            catch( Exception ex )
            {
                // Failures are reported on the console only, and Main still returns normally. A
                // file that was partly written stays on disk.
                Console.WriteLine( "WsusMigrationExport failed with the below exception!" );
                Console.WriteLine( ex.ToString() );
            }
            finally
            {
                if( dataWriter != null )
                {
                    // Closing the writer flushes any buffered output and releases the file,
                    // including after an exception.
                    dataWriter.Close();
                }
                if( tempReader != null )
                {
                    tempReader.Close();
                }
            }
        }        
    }
} 
