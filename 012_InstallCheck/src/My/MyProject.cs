/*
 * Gives each thread lazy access to its own MyApplication through MyProject.Application.
 */
namespace InstallCheck.My {
    /// <summary>
    /// My.MyProject module, as the VB compiler makes it for a console program
    /// </summary>
    [global::Microsoft.VisualBasic.HideModuleName()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal static class MyProject {
        
        /// <summary>
        /// ThreadStatic gives each thread its own copy of this field. The first read of Application
        /// on a thread creates an instance, and later reads on that thread reuse it.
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
}
