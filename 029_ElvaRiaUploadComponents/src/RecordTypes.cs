/*
 * Record kinds numbered from one, Category first, in declared order.
 */
namespace ElvaRia.Upload.Components {
    public enum RecordTypes { Category = 1, MainRecord, MainCoverImage, Resource, AudioChapter, ImageFile, LearningObjectFile, PodcastEpisode, VideoChapter, VideoSubtitle }
}
