/*
 * Validation results: zero is no error, minus one is error, positives name mismatches.
 */
namespace ElvaRia.Upload.Components {
    public enum VideoValidationStatus {
        Error = -1,
        NoError = 0,
        MismatchedFileSize = 1,
        MismatchedVideoDuration = 2
    }
}
