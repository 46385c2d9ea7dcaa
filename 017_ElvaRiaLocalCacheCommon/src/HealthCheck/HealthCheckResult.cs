/*
 * Result of a health check: a status and a description, plus Healthy, which is true only when the
 * status is HealthStatus.Healthy.
 */
namespace ElvaRia.LocalCache.Common.HealthCheck
{
    public class HealthCheckResult
    {
        public bool Healthy => Status == HealthStatus.Healthy;
        public HealthStatus Status { get; }
        public string Description { get; }

        public HealthCheckResult(HealthStatus status, string description)
        {
            Status = status;
            Description = description;
        }
    }
}
