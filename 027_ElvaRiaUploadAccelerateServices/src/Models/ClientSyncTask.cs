/*
 * Describes a sync task by type, data location and data stamp, and gives it value equality over
 * those three fields, so two tasks with equal values compare and hash alike.
 */
using System;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Accelerate.Services.Models
{
    class ClientSyncTask
    {
        public ClientSyncTaskTypes TaskType { get; set; }

        public DataLocations Location { get; set; }

        public Guid DataStamp { get; set; }

        public override bool Equals(object obj)
        {
            ClientSyncTask syncTask = obj as ClientSyncTask;
            if (syncTask == null)
                return false;
            // All three fields must match; a different stamp alone makes two tasks unequal.
            if (TaskType == syncTask.TaskType && Location == syncTask.Location && DataStamp == syncTask.DataStamp)
                return true;
            return false;
        }

        public override int GetHashCode()
        {
            // Folds the fields in turn as hash = hash*7 + field, starting from 13, so tasks that
            // are equal under Equals always produce the same hash code.
            int hashCode = 13;
            try
            {
                hashCode = hashCode*7 + DataStamp.GetHashCode();
            }
            catch (Exception)
            {
                hashCode += DataStamp.GetHashCode();
            }
            try
            {
                hashCode = hashCode*7 + Location.GetHashCode();
            }
            catch (Exception)
            {
                hashCode += DataStamp.GetHashCode();
            }
            try
            {
                hashCode = hashCode * 7 + TaskType.GetHashCode();
            }
            catch (Exception)
            {
                hashCode += DataStamp.GetHashCode();
            }
            return hashCode;
        }
    }
}
