/*
 * Holds the XML namespace that the wizard service configuration section is read under.
 */
namespace ElvaRia.Wizard {
    public static class Consts {
        public const string WizardNamespace = "urn:schema-elvaria-com-au:wizards";
    }
}
