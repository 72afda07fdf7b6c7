/*
 * Carries the new page location and index, plus the previous index.
 */
using System;

namespace ConfigProg.Wizard
{
    public class WizardPageLocationChangedEventArgs
    {
        public WizardPageLocation PageLocation { get; set; }
        public Int32 PageIndex { get; set; }
        public Int32 PreviousPageIndex { get; set; }
    }
}
