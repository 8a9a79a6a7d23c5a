/*
 * Runs a full sync between a handheld project file and a desktop project file. It checks that data
 * crosses in both directions and that an update-update conflict is resolved by the strategy the
 * factory hands out. Edits go straight to each file through SqlCeProject, each in its own
 * open-and-dispose, so no file is held open while Synchronize runs. The resolver factory records
 * every conflict it is asked about, which lets the test pin which tables conflicted.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using Microsoft.Synchronization.Data;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Synchronization;
using SELVEREN.Aspect.Synchronization.ConflictResolution;
using SELVEREN.Common.Data.SqlCe;
using Xunit;

namespace SELVEREN.Aspect.Tests
{
    public class SyncTests
    {
        /// <summary>
        /// Writes the handheld's row over the desktop's for attribute values and keeps the desktop's
        /// row otherwise, recording each conflict.
        /// </summary>
        private sealed class RecordingResolverFactory : IConflictResolverFactory
        {
            /// <summary>
            /// Holds one entry per conflict handed to the factory, as the local change's table name
            /// and the conflict type, in the order they arrive.
            /// </summary>
            public readonly List<Tuple<string, DbConflictType>> Conflicts = new List<Tuple<string, DbConflictType>>();

            public IDbConflictResolutionStrategy<T> GetDbConflictResolutionStrategy<T>(DbSyncConflict conflict) where T : SqlCeDatabase
            {
                Conflicts.Add(Tuple.Create(conflict.LocalChange.TableName, conflict.Type));
                return new Strategy<T>();
            }

            private sealed class Strategy<T> : IDbConflictResolutionStrategy<T> where T : SqlCeDatabase
            {
                public ApplyAction? GetConflictResolutionAction(DataTable localChange, T localProject, DataTable remoteChange, T remoteProject, DbConflictType conflictType)
                {
                    // Only StringDataTags rows are force-written; every other conflicted table
                    // gets Continue.
                    return localChange.TableName == "StringDataTags" ? ApplyAction.RetryWithForceWrite : ApplyAction.Continue;
                }
            }
        }

        /// <summary>
        /// Opens the file outside ProjectFactory, runs the edit against its storage and disposes
        /// the project, so the file is closed before the next step.
        /// </summary>
        private static void Edit(string projectFile, Action<ProjectStorage> edit)
        {
            using (var project = new SqlCeProject(projectFile))
            {
                project.Open();
                edit(project.Storage);
            }
        }

        /// <summary>
        /// The handheld file is the first argument and the desktop file the second. The
        /// synchronizer is disposed once Synchronize returns its outcome.
        /// </summary>
        private static SyncOutcome Sync(string mobileFile, string desktopFile, IConflictResolverFactory factory)
        {
            using (var synchronizer = SynchronizerFactory.GetItemSynchronizer<ProjectInfo>(mobileFile, desktopFile, factory))
            {
                return synchronizer.Synchronize();
            }
        }

        [Fact]
        public void ProjectSyncsBothWaysAndResolvesAConflict()
        {
            using (var test = new TestProject("Sync"))
            {
                // Assigned inside the edit lambda, because Edit takes an Action and returns
                // nothing.
                Key valveKey = null;
                SpatialFeatureType layer = null;
                Edit(test.FilePath, storage =>
                {
                    layer = TestProject.AddLayer(storage, "Valve");
                    var valve = new SpatialFeature(layer, DataStorage.Key.Empty, new Point(1, 2));
                    valveKey = storage.Add(valve);
                    storage.Add(valve, new StringAttribute("State", "Open"));
                    storage.Add(valve, new FeatureLabel { Text = "V1", Color = "#000000", FontSize = 8 });
                });

                // The handheld copy starts blank and gets the desktop's data from the sync.
                var mobileFile = Path.Combine(test.Directory, "mobile." + FileExtensions.Project);
                // Created with the desktop project's info, so both files describe the same
                // project.
                new SqlCeProjectCreator().CreateEmptyProject(mobileFile, test.Info);
                var first = new RecordingResolverFactory();
                // A sync that is not canceled must have copied the valve's State and its label
                // onto the blank handheld file.
                Assert.False(Sync(mobileFile, test.FilePath, first).Canceled);
                Edit(mobileFile, storage =>
                {
                    Assert.Equal("Open", storage.GetAttributeByName<StringAttribute>(valveKey, "State").Value);
                    Assert.Equal("V1", storage.GetFeatureLabel(valveKey).Text);
                });

                // Both sides change the valve's state; the handheld also adds a part.
                Edit(test.FilePath, storage =>
                {
                    // The desktop sets Closed and the handheld sets Broken on the same attribute,
                    // which makes one update-update conflict on StringDataTags at the next sync.
                    var state = storage.GetAttributeByName<StringAttribute>(valveKey, "State");
                    state.SetValue("Closed", false);
                    storage.Modify(state);
                });
                Key addedKey = null;
                Edit(mobileFile, storage =>
                {
                    var state = storage.GetAttributeByName<StringAttribute>(valveKey, "State");
                    state.SetValue("Broken", false);
                    storage.Modify(state);
                    // The layer is read back from the handheld's storage by key rather than
                    // reusing the object built during the desktop edit.
                    var added = new SpatialFeature(storage.GetFeatureLayer(layer.LayerKey), DataStorage.Key.Empty, new Point(3, 4));
                    addedKey = storage.Add(added);
                });

                var second = new RecordingResolverFactory();
                Assert.False(Sync(mobileFile, test.FilePath, second).Canceled);
                // ProjectInfo conflicts are filtered out and not pinned. Apart from those, the
                // only conflict must be the State update on StringDataTags.
                Assert.Equal(new[] { Tuple.Create("StringDataTags", DbConflictType.LocalUpdateRemoteUpdate) }, second.Conflicts.Where(c => c.Item1 != "ProjectInfo"));
                foreach (var file in new[] { mobileFile, test.FilePath })
                {
                    Edit(file, storage =>
                    {
                        // With the force-write strategy the handheld's Broken wins in both files,
                        // and the feature added only on the handheld exists in both.
                        Assert.Equal("Broken", storage.GetAttributeByName<StringAttribute>(valveKey, "State").Value);
                        Assert.NotNull(storage.GetFeature(addedKey));
                    });
                }
            }
        }
    }
}
