/*
 * Declares an empty class whose only constructor does nothing.
 */
namespace AutomationClassLibrary.globalClasses {
    public class reports {
        public reports() {
        }
    }
}
