/*
 * Gives the VB My namespace an application object. MyProject.Application creates a MyApplication
 * on first access and caches it per thread.
 */
namespace PSDImport.My {
    /// <summary>
    /// My.MyProject module and My.Application class, as the VB compiler makes them for a console program
    /// </summary>
    [global::Microsoft.VisualBasic.HideModuleName()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal static class MyProject {
        
        /// <summary>
        /// ThreadStatic gives each thread its own field, and a field initializer would run on one
        /// thread only. The lazy null check therefore creates one instance per thread.
        /// </summary>
        [global::System.ThreadStatic()]
        private static MyApplication m_AppObject;
        
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Application")]
        internal static MyApplication Application {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                if (m_AppObject == null) {
                    m_AppObject = new MyApplication();
                }
                return m_AppObject;
            }
        }
    }

    /// <summary>
    /// Adds no members; all of its behaviour comes from ConsoleApplicationBase.
    /// </summary>
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal class MyApplication : global::Microsoft.VisualBasic.ApplicationServices.ConsoleApplicationBase {
    }
}
