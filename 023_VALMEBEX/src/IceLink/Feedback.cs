using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Describes supported feedback.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Feedback
    {
        /// <summary>
        /// Set only in the constructor, so a Feedback is immutable.
        /// </summary>
        private string _Type;
        private string _Parameter;

        /// <summary>
        /// Gets the feedback type.
        /// </summary>
        public string Type { get { return _Type; } }

        /// <summary>
        /// Gets the feedback parameter.
        /// </summary>
        public string Parameter { get { return _Parameter; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="Feedback"/> class.
        /// </summary>
        /// <param name="type">The feedback type.</param>
        /// <param name="parameter">The feedback parameter.</param>
        public Feedback(string type, string parameter)
        {
            _Type = type;
            _Parameter = parameter;
        }
    }
}
