/*
 * Declares a MediaPortal window base whose fields point at the controls in a skin: each field
 * carries the numeric control id that MediaPortal uses to bind it to the matching skin element
 * when the window loads. The fields start null, so derived windows should not touch them until
 * that binding has happened.
 */
using MediaPortal.GUI.Library;
using MediaPortal.Util;
using MediaPortal.Dialogs;

namespace MyNetFlix
{
    public class Controls : GUIWindow
    {
        /// <summary>
        /// The attribute number has to match the control's id in the skin. Declaration order does
        /// not follow id order (sortButton is 9, myRatings is 12), so a new control needs an id
        /// that is not already used here.
        /// </summary>
        [SkinControlAttribute(2)]
        protected GUIButtonControl dvdButton = null;
        [SkinControlAttribute(3)]
        protected GUIButtonControl instantButton = null;
        [SkinControlAttribute(9)]        
		protected GUISortButtonControl sortButton = null;
        [SkinControlAttribute(4)]
        protected GUIButtonControl searchButton = null;
        [SkinControlAttribute(5)]             
		protected GUIButtonControl athomeButton = null;
        [SkinControlAttribute(6)]             
		protected GUIButtonControl historyButton = null;
        [SkinControlAttribute(7)]             
		protected GUIButtonControl recommendationButton = null;
        [SkinControlAttribute(8)]             
		protected GUIButtonControl newDVDButton = null;
        [SkinControlAttribute(12)]
        protected GUIButtonControl myRatings = null;
        [SkinControlAttribute(10)]             
		protected GUIButtonControl upcomingButton = null;
        [SkinControlAttribute(11)]             
		protected GUIButtonControl switchButton = null;
        [SkinControlAttribute(14)]
        protected GUISortButtonControl netflixUserListing = null;
        [SkinControlAttribute(18)]
        protected GUIButtonControl netflixTopPicks = null;
        /// <summary>
        /// The facade at id 50 and the cover image at id 63 are the only bound controls here that
        /// are not buttons.
        /// </summary>
        [SkinControlAttribute(50)]
        protected GUIFacadeControl facadeQueue = null;
        [SkinControlAttribute(63)]
        protected GUIImage imgCover = null;

        /// <summary>
        /// Public and starts true. Nothing in this class reads or changes it.
        /// </summary>
        public bool showFirstBD = true;

        public Controls()
        {
        } 
    }
}
