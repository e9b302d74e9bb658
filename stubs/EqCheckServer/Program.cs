// Stand-in for the inspection server, which can't be had here: started with
//   dotnet run --project stubs/EqCheckServer -- --urls http://127.0.0.1:5080
EqCheckServer.InspectionServer.Build(args).Run();
