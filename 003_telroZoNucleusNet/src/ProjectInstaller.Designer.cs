namespace telroZo.Nucleus.Net
{
  partial class ProjectInstaller
  {
    private System.ComponentModel.IContainer components = null;
    private System.ServiceProcess.ServiceProcessInstaller serviceProcessInstaller_NucleusNet;
    private System.ServiceProcess.ServiceInstaller serviceInstaller_NucleusNet;

    private void InitializeComponent()
    {
      this.serviceProcessInstaller_NucleusNet = new System.ServiceProcess.ServiceProcessInstaller();
      this.serviceInstaller_NucleusNet = new System.ServiceProcess.ServiceInstaller();
      this.serviceProcessInstaller_NucleusNet.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
      this.serviceProcessInstaller_NucleusNet.Password = null;
      this.serviceProcessInstaller_NucleusNet.Username = null;
      this.serviceInstaller_NucleusNet.DelayedAutoStart = true;
      this.serviceInstaller_NucleusNet.Description = "Nucleus Net hálózati kiszolgáló szolgáltatás";
      this.serviceInstaller_NucleusNet.DisplayName = "NucleusNetService";
      this.serviceInstaller_NucleusNet.ServiceName = "Nucleus Net Service";
      this.Installers.AddRange(new System.Configuration.Install.Installer[] {
            this.serviceProcessInstaller_NucleusNet,
            this.serviceInstaller_NucleusNet});
    }

    #region Windows Component Designer generated code
    #endregion
  }
}
