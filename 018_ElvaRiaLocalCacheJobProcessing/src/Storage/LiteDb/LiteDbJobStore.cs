/*
 * Stores jobs in a single LiteDB collection named jobs and hands them out to workers. Create turns
 * a Job into a LiteDbJobData record with JSON arguments; FetchNext polls for the next due,
 * unclaimed job, claims it by stamping DequeuedTime and rebuilds a Job by reflection. All database
 * access goes through GetJobCollection, which holds one lock, and the nested LiteDbJobContext lets
 * a fetched job update or requeue its own record later.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ElvaRia.LocalCache.Common.Exceptions;
using LiteDB;
using Newtonsoft.Json;

namespace ElvaRia.LocalCache.JobProcessing.Storage.LiteDb
{
    class LiteDbJobStore : IJobStore
    {
        private bool _disposed;

        private readonly LiteDatabase _database;
        private readonly object _lock = new object();
        private readonly JsonSerializerSettings _serializerSettings = new JsonSerializerSettings();

        public LiteDbJobStore(string path, string fileName)
        {
            // Opens the file in LiteDB's direct connection mode.
            _database = new LiteDatabase(new ConnectionString
            {
                Filename = Path.Combine(path, fileName),
                Connection = ConnectionType.Direct
            });
        }

        /// <summary>
        /// Blocks until a job is found, checking about once a second; a cancelled token makes it
        /// throw OperationCanceledException instead of returning null.
        /// </summary>
        public IFetchedJob FetchNext(string[] queues, CancellationToken cancellationToken)
        {
            CheckDisposed();

            // A do-while, so one lookup happens even if the token is already cancelled.
            do
            {
                var jobData = GetJobDataNext(queues);
                if (jobData != null)
                {
                    return CreateFetchedJob(jobData);
                }

                // Returns early when the token is cancelled, so shutdown isn't delayed by the full
                // second.
                cancellationToken.WaitHandle.WaitOne(TimeSpan.FromSeconds(1));
            } while (!cancellationToken.IsCancellationRequested);


            throw new OperationCanceledException();
        }

        public string Create(string queue, Job job, DateTimeOffset runAt)
        {
            CheckDisposed();

            var methodData = JobHelper.CreateJobMethodData(job);
            // The Guid's N format gives 32 hex digits with no hyphens, used as the record id.
            var data = new LiteDbJobData
            {
                Id = Guid.NewGuid().ToString("N"),
                Queue = queue,
                RunAt = runAt,
                JobState = (int) JobState.Enqueued,
                EnqueuedTime = (DateTimeOffset) DateTime.UtcNow,
                MethodData = methodData,
                Arguments = SerializeArguments(job.Args)
            };

            GetJobCollection(col =>
            {
                // Indexes the fields that fetching and state queries filter by; EnsureIndex does
                // nothing if the index already exists.
                col.EnsureIndex(x => x.RunAt);
                col.EnsureIndex(x => x.JobState);

                col.Insert(data);
            });

            return data.Id;
        }

        /// <summary>
        /// Returns ids only, for every job whose stored state matches.
        /// </summary>
        public IEnumerable<string> GetJobs(JobState jobState)
        {
            CheckDisposed();

            return GetJobCollection(col =>
            {
                var state = (int) jobState;
                return col.Find(x => x.JobState == state);
            }).Select(j => j.Id);
        }

        public IFetchedJob GetJob(string id)
        {
            CheckDisposed();

            var jobData = GetJobCollection(col =>
            {
                return col.FindById(id);
            });

            return CreateFetchedJob(jobData);
        }

        /// <summary>
        /// Picks and claims in one locked step, so two fetchers in this process can't take the same
        /// job.
        /// </summary>
        private LiteDbJobData GetJobDataNext(IList<string> queues)
        {
            CheckDisposed();

            var now = DateTimeOffset.UtcNow;
            return GetJobCollection(col =>
            {
                // Queue order is priority: with queues ["critical", "default"], a due critical job
                // wins over an older due default job, and within a queue the earliest RunAt goes
                // first; the DequeuedTime filter runs in memory after the query.
                var jobData = col
                    .Find(x => x.RunAt <= now && queues.Contains(x.Queue))
                    .Where(x => x.DequeuedTime == null)
                    .OrderBy(x => queues.IndexOf(x.Queue))
                    .ThenBy(x => x.RunAt)
                    .FirstOrDefault();
                if (jobData == null)
                {
                    return null;
                }

                // Stamping the claim time hides the job from later fetches until Requeue clears
                // it.
                jobData.DequeuedTime = now;
                col.Update(jobData);
                return jobData;
            });
        }

        /// <summary>
        /// Throws JobProcessorException if the stored method can no longer be resolved.
        /// </summary>
        private LiteDbFetchedJob CreateFetchedJob(LiteDbJobData jobData)
        {
            var jobType = JobHelper.GetJobType(jobData.MethodData);
            var job = JobHelper.GetJobMethod(jobData.MethodData);
            var args = DeserializeArguments(jobData.Arguments);

            return new LiteDbFetchedJob(jobData.Id, new Job(jobType, job, args),
                new LiteDbJobContext(jobData.Id, this));
        }

        /// <summary>
        /// Each argument keeps its runtime type name, so a derived value comes back as that type;
        /// null becomes an empty entry.
        /// </summary>
        private List<LiteDbJobArgument> SerializeArguments(IEnumerable<object> objs)
        {
            return objs.Select(o =>
            {
                if (o == null)
                {
                    return new LiteDbJobArgument();
                }

                return new LiteDbJobArgument
                {
                    Json = JsonConvert.SerializeObject(o, _serializerSettings),
                    Type = o.GetType().AssemblyQualifiedName
                };
            }).ToList();
        }

        /// <summary>
        /// Reverses SerializeArguments position by position, so values line up with the method's
        /// parameters.
        /// </summary>
        private static object[] DeserializeArguments(IEnumerable<LiteDbJobArgument> arguments)
        {
            return arguments.Select(a =>
            {
                if (a.Type == null)
                {
                    return null;
                }

                return (JsonConvert.DeserializeObject(a.Json, Type.GetType(a.Type)));
            }).ToArray();
        }

        /// <summary>
        /// Every store operation funnels through this lock; the collection is touched only while it
        /// is held.
        /// </summary>
        private void GetJobCollection(Action<ILiteCollection<LiteDbJobData>> func)
        {
            CheckDisposed();

            lock (_lock)
            {
                var col = _database.GetCollection<LiteDbJobData>("jobs");
                func(col);
            }
        }

        private T GetJobCollection<T>(Func<ILiteCollection<LiteDbJobData>, T> func)
        {
            CheckDisposed();

            lock (_lock)
            {
                var col = _database.GetCollection<LiteDbJobData>("jobs");
                return func(col);
            }
        }

        /// <summary>
        /// A second call returns without effect; later operations throw ObjectDisposedException
        /// through CheckDisposed.
        /// </summary>
        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            _disposed = true;

            _database?.Dispose();
        }

        private void CheckDisposed()
        {
            if (_disposed)
            {
                throw new ObjectDisposedException(nameof(LiteDbJobStore));
            }
        }

        /// <summary>
        /// Binds one job id to the store so a fetched job can change its own record later; each
        /// call goes through the store's lock.
        /// </summary>
        internal class LiteDbJobContext
        {
            private readonly string _jobId;
            private readonly LiteDbJobStore _jobStore;

            public LiteDbJobContext(string jobId, LiteDbJobStore jobStore)
            {
                _jobId = jobId;
                _jobStore = jobStore;
            }

            public void SetState(JobState jobState)
            {
                _jobStore.GetJobCollection(col =>
                {
                    var jobData = GetJobData(col);
                    jobData.JobState = (int) jobState;
                    col.Update(jobData);
                });
            }

            /// <summary>
            /// Clearing DequeuedTime makes the job eligible for GetJobDataNext again; its state is
            /// left unchanged.
            /// </summary>
            public void Requeue()
            {
                _jobStore.GetJobCollection(col =>
                {
                    var jobData = GetJobData(col);
                    jobData.DequeuedTime = null;
                    col.Update(jobData);
                });
            }

            public void Remove()
            {
                _jobStore.GetJobCollection(col =>
                {
                    col.Delete(_jobId);
                });
            }

            /// <summary>
            /// Throws JobProcessorException when the record was deleted or never existed.
            /// </summary>
            private LiteDbJobData GetJobData(ILiteCollection<LiteDbJobData> collection)
            {
                var jobData = collection.FindById(_jobId);
                if (jobData == null)
                {
                    throw new JobProcessorException($"Unknown Job {_jobId}");
                }

                return jobData;
            }
        }
    }
}
