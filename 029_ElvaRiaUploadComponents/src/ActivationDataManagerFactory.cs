/*
 * Builds a SimpleActivationDataManager over the given parent service provider and sets its
 * DatabaseFilePath to the given path.
 */
using System;
using ElvaRia.Upload.Components.Controller;

namespace ElvaRia.Upload.Components
{
    public static class ActivationDataManagerFactory
    {
        public static IActivationDataManager CreateSimpleManager(IServiceProvider parentProvider, string databaseFilePath)
        {
            return new SimpleActivationDataManager(parentProvider) { DatabaseFilePath = databaseFilePath };
        }
    }
}
