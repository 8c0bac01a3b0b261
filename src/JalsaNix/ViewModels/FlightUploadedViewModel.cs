/*
 * Shows the result of a flight-log upload. The caller sets Request and Response and then calls
 * init, which the constructor does not call, to copy the uploaded file name and byte count. From
 * there the user can reveal the local copy of the file in Explorer or open the flight's web link.
 */
using GalaSoft.MvvmLight.Command;
using System;
using System.Diagnostics;
using System.IO;
using JalsaNix.DomainModel;
using JalsaNix.Networking;
using JalsaNix.Styles.Helpers;

namespace JalsaNix.ViewModels
{
    public class FlightUploadedViewModel : ApplicationViewModelBase
    {
        #region "Properties"

        private SaveFlightLogRequest _request;
        public SaveFlightLogRequest Request
        {
            get { return _request; }
            set
            {
                _request = value;
                RaisePropertyChanged("Request");
            }
        }

        private SaveFlightLogResponse _response;
        public SaveFlightLogResponse Response
        {
            get { return _response; }
            set
            {
                _response = value;
                RaisePropertyChanged("Response");
            }
        }

        private string _id;
        public string ID
        {
            get { return _id; }
            set
            {
                _id = value;
                RaisePropertyChanged("ID");
                // Enables the flight-detail command once an ID is present, although the command
                // itself opens Link, not anything built from ID.
                OpenFlightDetailCommand.RaiseCanExecuteChanged();
            }
        }

        private string _fileUploaded;
        public string FileUploaded
        {
            get { return _fileUploaded; }
            set
            {
                _fileUploaded = value;
                RaisePropertyChanged("FileUploaded");
            }
        }

        private int _bytesUploaded;
        public int BytesUploaded
        {
            get { return _bytesUploaded; }
            set
            {
                _bytesUploaded = value;
                RaisePropertyChanged("BytesUploaded");
            }
        }

        private string _link;
        public string Link
        {
            get { return _link; }
            set
            {
                _link = value;
                RaisePropertyChanged("Link");
            }
        }

        #endregion

        #region "Commands"

        public RelayCommand OpenLocalFolderCommand { get; set; }
        public RelayCommand OpenFlightDetailCommand { get; set; }

        #endregion

        #region "Constructors"

        public FlightUploadedViewModel() : base()
        {
            OpenLocalFolderCommand = new RelayCommand(openLocalFolderCommandExecute);
            OpenFlightDetailCommand = new RelayCommand(openFlightDetailCommandExecute, openFlightDetailCommandCanExecute);
        }

        private bool openFlightDetailCommandCanExecute()
        {
            if (string.IsNullOrEmpty(ID))
            {
                return false;
            }

            return true;
        }

        private void openLocalFolderCommandExecute()
        {
            var config = LoggerConfiguration.GetConfiguration();
            if (!Directory.Exists(config.StandardFolder))
            {
                return;
            }

            // Looks for the uploaded file by name in the standard folder; if either the folder or
            // that file is missing, nothing opens.
            string file_path = config.StandardFolder + "\\" + FileUploaded;
            if (File.Exists(file_path))
            {
                // Explorer's /select switch opens the folder with the file highlighted; the path
                // is quoted so that spaces in it don't split the argument.
                string arguments = "/select, \"" + file_path + "\"";
                Process.Start("explorer.exe", arguments);
            }
        }

        private void openFlightDetailCommandExecute()
        {
            try
            {
                // Any failure to start Link is recorded by telemetry and otherwise ignored, so the
                // view stays open.
                Process.Start(Link);
            }
            catch (Exception ex)
            {
                TelemetryHelper.TrackException(ex);
            }
        }
        #endregion

        public override void init()
        {
            try
            {
                // A null Request leaves both fields untouched.
                if (Request != null)
                {
                    FileUploaded = Request.Filename;
                    // If BinaryData is null, this throws after FileUploaded has already been set,
                    // so the name shows while BytesUploaded keeps its previous value.
                    BytesUploaded = Request.BinaryData.Length;
                }
            }
            catch (Exception ex)
            {
                // Errors are only reported to telemetry; whatever was set before the error stays
                // visible.
                TelemetryHelper.TrackException(ex);
            }
        }
    }
}
