// A stand-in for the Project host's object model (Microsoft.Office.Interop.MSProject), because
// Project can't be had here. It keeps the open projects, the active project with its window and
// the host's main window, which FindWindow finds by its class name.
using System;
using OfficeStandIns;
using weldaVo.Utilities;

namespace Microsoft.Office.Interop.MSProject
{
    public enum PjSaveType
    {
        pjDoNotSave = 0,
        pjSave = 1,
        pjPromptSave = 2
    }

    public class Application
    {
        public Application()
        {
            Projects = new Projects();
            IWorkNativeMethods.CreateWindow("JWinproj-WhimperMainClass", "Project");
        }

        public bool Visible { get; set; }
        public Projects Projects { get; }
        public Project ActiveProject { get; internal set; }
        public string Version { get; set; } = "16.0";

        /// <summary>Opens the file, or activates the project already open from it.</summary>
        public bool FileOpenEx(string name, bool readOnly = false)
        {
            Project project = Projects.Find(p => string.Equals(p.FullName, System.IO.Path.GetFullPath(name), StringComparison.OrdinalIgnoreCase));
            if (project == null)
            {
                project = new Project(this, name, readOnly);
                Projects.Add(project);
            }
            project.Activate();
            return true;
        }

        /// <summary>
        /// Closes the active project; pjSave saves it first. Nobody can answer a prompt here, so
        /// pjPromptSave closes it like pjDoNotSave. The last opened project left becomes active.
        /// </summary>
        public bool FileCloseEx(PjSaveType save)
        {
            if (ActiveProject == null)
            {
                return false;
            }
            if (save == PjSaveType.pjSave)
            {
                ActiveProject.Saved = true;
            }
            Projects.Remove(ActiveProject);
            ActiveProject = Projects.Count > 0 ? Projects[Projects.Count] : null;
            return true;
        }
    }

    public class Project : OpenedFile
    {
        internal Project(Application app, string fileName, bool readOnly) : base(fileName)
        {
            Application = app;
            ReadOnly |= readOnly;
            Windows = new Windows(new Window { Caption = Name });
        }

        public Application Application { get; }

        /// <summary>The object that holds the project when it is embedded, else null.</summary>
        public object Container { get; set; }

        public bool Saved { get; set; } = true;
        public Windows Windows { get; }

        public void Activate()
        {
            Application.ActiveProject = this;
        }
    }

    public class Projects : FileCollection<Project>
    {
    }

    public class Window
    {
        public string Caption { get; set; }
    }

    public class Windows
    {
        internal Windows(Window window)
        {
            ActiveWindow = window;
        }

        public Window ActiveWindow { get; }
    }
}
